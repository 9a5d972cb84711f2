<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Login.aspx.vb" Inherits="AgroNest.Login" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>AgroNest - Login</title>
</head>
<body>
    <form id="form1" runat="server">
        <h1>AgroNest</h1>
        <fieldset>
            <legend>Sign in</legend>
            <p>Username <asp:TextBox ID="txtUsername" runat="server" /></p>
            <p>Password <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></p>
            <asp:Button ID="btnLogin" runat="server" Text="Login" OnClick="btnLogin_Click" />
            <asp:Label ID="lblLoginError" runat="server" ForeColor="Red" />
        </fieldset>
        <fieldset>
            <legend>Register</legend>
            <p>Full name <asp:TextBox ID="txtNewFullName" runat="server" /></p>
            <p>Username <asp:TextBox ID="txtNewUsername" runat="server" /></p>
            <p>Email <asp:TextBox ID="txtNewEmail" runat="server" /></p>
            <p>Password <asp:TextBox ID="txtNewPassword" runat="server" TextMode="Password" /></p>
            <asp:Button ID="btnRegister" runat="server" Text="Register" OnClick="btnRegister_Click" />
            <asp:Label ID="lblRegisterError" runat="server" ForeColor="Red" />
            <asp:Label ID="lblRegisterSuccess" runat="server" ForeColor="Green" />
        </fieldset>
        <fieldset>
            <legend>Forgot password</legend>
            <p>Email <asp:TextBox ID="txtForgotEmail" runat="server" /></p>
            <asp:Button ID="btnReset" runat="server" Text="Send reset link" OnClick="btnReset_Click" />
            <asp:Label ID="lblResetInfo" runat="server" />
        </fieldset>
    </form>
</body>
</html>
