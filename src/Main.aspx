<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Main.aspx.vb" Inherits="AgroNest.Main" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>AgroNest</title>
</head>
<body>
    <form id="form1" runat="server">
        <h1>AgroNest</h1>
        <asp:LinkButton ID="btnLogout" runat="server" OnClick="btnLogout_Click">Logout</asp:LinkButton>
    </form>
</body>
</html>
