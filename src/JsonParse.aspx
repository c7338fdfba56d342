<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestMaster.JsonParse" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Pilot profile</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr><th>Pilot rating</th><td><asp:Label ID="Label1" runat="server" /></td></tr>
            <tr><th>Registered</th><td><asp:Label ID="Label2" runat="server" /></td></tr>
            <tr><th>Region</th><td><asp:Label ID="Label3" runat="server" /></td></tr>
            <tr><th>Division</th><td><asp:Label ID="Label4" runat="server" /></td></tr>
            <tr><th>Pilot hours</th><td><asp:Label ID="Label5" runat="server" /></td></tr>
            <tr><th>ATC hours</th><td><asp:Label ID="Label6" runat="server" /></td></tr>
            <tr><th>S1</th><td><asp:Label ID="Label7" runat="server" /></td></tr>
            <tr><th>S2</th><td><asp:Label ID="Label8" runat="server" /></td></tr>
            <tr><th>S3</th><td><asp:Label ID="Label9" runat="server" /></td></tr>
            <tr><th>C1</th><td><asp:Label ID="Label10" runat="server" /></td></tr>
            <tr><th>C2</th><td><asp:Label ID="Label11" runat="server" /></td></tr>
            <tr><th>C3</th><td><asp:Label ID="Label12" runat="server" /></td></tr>
            <tr><th>I1</th><td><asp:Label ID="Label13" runat="server" /></td></tr>
            <tr><th>I2</th><td><asp:Label ID="Label14" runat="server" /></td></tr>
            <tr><th>I3</th><td><asp:Label ID="Label15" runat="server" /></td></tr>
            <tr><th>SUP</th><td><asp:Label ID="Label16" runat="server" /></td></tr>
            <tr><th>ADM</th><td><asp:Label ID="Label17" runat="server" /></td></tr>
        </table>
        <asp:GridView ID="GridView1" runat="server" AllowPaging="true" PageSize="5" />
    </form>
</body>
</html>
