<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestMaster.login" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Sign in</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:TextBox ID="txtuser" runat="server" placeholder="User name" />
        <asp:TextBox ID="txtpassword" runat="server" TextMode="Password" placeholder="Password" />
        <asp:Button ID="btncreate" runat="server" Text="Create account" />
        <asp:Button ID="btnlogin" runat="server" Text="Sign in" />
    </form>
</body>
</html>
