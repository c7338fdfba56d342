''' <summary>
''' Starts the OAuth sign-in for the DiscordId given in the query string. It keeps that id in
''' Session for VatAuthentication and sends the browser to the configured authorize endpoint; a
''' request without Id goes to Unauthorize.html instead.
''' </summary>
Public Class SendAuthentication
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            If IsNothing(Request.QueryString("Id")) Then
                Response.Redirect("Unauthorize.html")
            Else
                VerifyInfo(Request.QueryString("Id"))
            End If
        End If
    End Sub

    Public Function VerifyInfo(ByVal DiscordId As String)
        'Check of dat gebruiker bestaat in VATSIM
        Session("DiscordId") = DiscordId
        Dim errormsg As String = String.Empty

        Response.Redirect(System.Configuration.ConfigurationManager.AppSettings("vatsimauth") & "oauth/authorize?client_id=YOUR_CLIENT_ID&redirect_uri=" & Uri.EscapeDataString(System.Configuration.ConfigurationManager.AppSettings("siteurl")) & "VatAuthentication&response_type=code&scope=full_name+vatsim_details+email+country")
        Return True
    End Function


End Class
