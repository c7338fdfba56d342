<%@ Page Language="C#" AutoEventWireup="false" Inherits="TestMaster.Pilots" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Pilots</title>
    <%: Styles.Render("~/Content/css") %>
    <%: Scripts.Render("~/bundles/jquery", "~/bundles/bootstrap") %>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <div class="container">
            <h1>Pilots</h1>
            <asp:UpdatePanel ID="UpdatePanel1" runat="server">
                <ContentTemplate>
                    <asp:Label ID="lblttlmembers" runat="server" />
                    <asp:GridView ID="GridView1" runat="server" AllowPaging="true" AllowSorting="true" CssClass="table">
                        <Columns>
                            <asp:TemplateField>
                                <ItemTemplate>
                                    <asp:Button ID="btnedit" runat="server" Text="Edit" CommandName="EditPilot" CommandArgument='<%# Eval("ID") %>' CssClass="btn btn-default btn-xs" />
                                </ItemTemplate>
                            </asp:TemplateField>
                            <asp:TemplateField>
                                <ItemTemplate>
                                    <asp:Button ID="btndelete" runat="server" Text="Delete" CommandName="DeletePilot" CommandArgument='<%# Eval("ID") %>' CssClass="btn btn-danger btn-xs" />
                                </ItemTemplate>
                            </asp:TemplateField>
                        </Columns>
                    </asp:GridView>
                    <div class="modal fade" id="editingproperties" tabindex="-1" role="dialog">
                        <div class="modal-dialog"><div class="modal-content">
                            <div class="modal-header"><h4 class="modal-title">Member <asp:Label ID="lblid" runat="server" /></h4></div>
                            <div class="modal-body">
                                VATSIM ID <asp:TextBox ID="txtvatid" runat="server" CssClass="form-control" />
                                Callsign JALTETOR <asp:TextBox ID="txtcallsign" runat="server" MaxLength="4" CssClass="form-control" />
                                Discord <asp:TextBox ID="txtdiscord" runat="server" CssClass="form-control" />
                                Full name <asp:TextBox ID="txtname" runat="server" CssClass="form-control" />
                                Email <asp:TextBox ID="txtemail" runat="server" CssClass="form-control" />
                            </div>
                            <div class="modal-footer">
                                <asp:Button ID="btnupdatedetails" runat="server" Text="Update" CssClass="btn btn-primary" />
                                <asp:Button ID="btncancel" runat="server" Text="Cancel" CssClass="btn btn-default" />
                            </div>
                        </div></div>
                    </div>
                    <div class="modal fade" id="errores" tabindex="-1" role="dialog">
                        <div class="modal-dialog"><div class="modal-content">
                            <div class="modal-body">
                                <p id="errtext" runat="server"></p>
                                <asp:Label ID="lblerrormessage" runat="server" Visible="false" />
                            </div>
                            <div class="modal-footer"><asp:Button ID="btncloseerror" runat="server" Text="Close" CssClass="btn btn-danger" /></div>
                        </div></div>
                    </div>
                </ContentTemplate>
            </asp:UpdatePanel>
            <asp:UpdateProgress ID="UpdateProgress1" runat="server" AssociatedUpdatePanelID="UpdatePanel1">
                <ProgressTemplate>Working...</ProgressTemplate>
            </asp:UpdateProgress>
        </div>
    </form>
</body>
</html>
