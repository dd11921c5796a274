<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="default.aspx.vb" Inherits="_default" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head id="Head1" runat="server">
    <title></title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="StatusLabel" runat="server" />
        <asp:Panel ID="LoginPanel" runat="server">
            UserID <asp:TextBox ID="UserID" runat="server" />
            <asp:Button ID="LoginButton" runat="server" Text="Login" />
        </asp:Panel>
    </form>
</body>
</html>
