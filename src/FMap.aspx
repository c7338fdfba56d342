<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestMaster.FMap" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Live map</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <asp:HiddenField ID="frommylat" runat="server" />
                <asp:HiddenField ID="frommylong" runat="server" />
                <asp:HiddenField ID="frommylbl" runat="server" />
                <asp:HiddenField ID="tomylat" runat="server" />
                <asp:HiddenField ID="tomylong" runat="server" />
                <asp:HiddenField ID="tolbl" runat="server" />
                <asp:HiddenField ID="plane_latitud" runat="server" />
                <asp:HiddenField ID="plane_longitud" runat="server" />
                <asp:HiddenField ID="plane_info" runat="server" />
                <asp:HiddenField ID="plane_hdg" runat="server" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
    <p id="flight"></p>
    <script>
        function field(id) { return document.getElementById(id).value; }
        document.getElementById('flight').textContent = field('plane_info') === '' ? 'DAL2163 is not online.' :
            'DAL2163 (' + field('plane_info') + ') at ' + field('plane_latitud') + ', ' + field('plane_longitud') +
            ' heading ' + field('plane_hdg') + ': ' + field('frommylbl') + ' (' + field('frommylat') + ', ' + field('frommylong') +
            ') to ' + field('tolbl') + ' (' + field('tomylat') + ', ' + field('tomylong') + ')';
    </script>
</body>
</html>
