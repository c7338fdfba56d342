<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestMaster.CallSignRequest" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Apply for a callsign</title>
    <%: Styles.Render("~/Content/css") %>
    <%: Scripts.Render("~/bundles/jquery", "~/bundles/bootstrap") %>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <div class="container">
            <div id="division" runat="server">
                <asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/PilotScores" Text="Pilot scores" />
            </div>
            <h1>Apply for a JALTETOR callsign</h1>
            <asp:UpdatePanel ID="UpdatePanel1" runat="server">
                <ContentTemplate>
                    VATSIM ID <asp:TextBox ID="txtvatsimid" runat="server" CssClass="form-control" />
                    Callsign JALTETOR <asp:TextBox ID="txtcallsign" runat="server" MaxLength="4" placeholder="11 to 9999" CssClass="form-control" />
                    <asp:LinkButton ID="lnkcheked" runat="server" CssClass="fa fa-toggle-off" Text="Give me a random callsign" />
                    Full name <asp:TextBox ID="txtfirstname" runat="server" CssClass="form-control" />
                    Discord ID <asp:TextBox ID="txtlastname" runat="server" CssClass="form-control" />
                    Email <asp:TextBox ID="txtemail" runat="server" CssClass="form-control" />
                    <asp:Label ID="lblmessage" runat="server" Visible="false" />
                    <asp:Button ID="btnrequest" runat="server" Text="Apply" CssClass="btn btn-primary" />
                    <div class="modal fade" id="modalalerts" tabindex="-1" role="dialog">
                        <div class="modal-dialog"><div class="modal-content">
                            <div class="modal-body"><asp:Label ID="ptextmodal" runat="server" /></div>
                            <div class="modal-footer"><asp:Button ID="btnclosedialog" runat="server" Text="Close" CssClass="btn btn-default" /></div>
                        </div></div>
                    </div>
                </ContentTemplate>
            </asp:UpdatePanel>
        </div>
    </form>
</body>
</html>
