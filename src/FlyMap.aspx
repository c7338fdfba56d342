<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestMaster.FlyMap" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Fly Map</title>
    <script>
        function fromAirport(code, lat, lng) {
            document.getElementById('airport').textContent = code + ' (' + lat + ', ' + lng + ')';
        }
    </script>
</head>
<body>
    <div id="airport"></div>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <Triggers><asp:PostBackTrigger ControlID="Button1" /></Triggers>
            <ContentTemplate>
                <asp:Button ID="Button1" runat="server" Text="Show departure airport" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
