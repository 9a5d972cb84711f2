<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ResetPassword.aspx.vb" Inherits="AgroNest.ResetPassword" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>AgroNest - Reset Password</title>
</head>
<body>
    <form id="form1" runat="server">
        <h1>Reset your password</h1>
        <asp:Panel ID="pnlReset" runat="server">
            <p>New password <asp:TextBox ID="txtNewPassword" runat="server" TextMode="Password" /></p>
            <p>Confirm password <asp:TextBox ID="txtConfirmPassword" runat="server" TextMode="Password" /></p>
            <asp:Button ID="btnUpdatePassword" runat="server" Text="Update Password" OnClick="btnUpdatePassword_Click" />
        </asp:Panel>
        <asp:Panel ID="pnlMessage" runat="server" Visible="false">
            <asp:Label ID="lblMessage" runat="server" />
            <p><a href="Login.aspx">Back to login</a></p>
        </asp:Panel>
    </form>
</body>
</html>
