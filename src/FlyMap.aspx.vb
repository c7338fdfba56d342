''' <summary>
''' Page whose button postback registers a client script calling fromAirport with a fixed airport
''' code and coordinates; the first load does nothing.
''' </summary>
Public Class FlyMap
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim mystr As String = "fromAirport('KSFO',37.6213,-122.37);"
        ClientScript.RegisterClientScriptBlock(Me.GetType, "ArpFrom_1", mystr, True)
    End Sub
End Class
