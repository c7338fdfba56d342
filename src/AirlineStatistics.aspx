<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestMaster.AirlineStatistics" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Airline statistics</title>
</head>
<body>
    <form id="form1" runat="server">
        <h1>IFR flights of our members</h1>
        <asp:GridView ID="GridView1" runat="server" AllowPaging="true" PageSize="10" />
    </form>
</body>
</html>
