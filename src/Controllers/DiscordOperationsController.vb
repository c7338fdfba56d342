Imports System.Data.SqlClient
Imports System.Net
Imports System.Web.Mvc

Namespace Controllers
''' <summary>
''' Serves JSON endpoints that map a Discord ID to the stored VATSIM ID and relay the rating
''' service's reply.
''' </summary>
Public Class DiscordOperationsController
    Inherits Controller

    ' GET: DiscordOperations
    Function Index() As ActionResult

        Return View()
    End Function

    <HttpPost()>
    Function GetVatsimRatingInfo(ByVal DiscordId As String) As ActionResult
        Dim ServerResponse As String = String.Empty
        Dim sqlstring As String = "SELECT VATID FROM STATS WHERE DISCORD_ID=@discordid"
        Dim dt As New DataTable
        Dim daex As New SqlClient.SqlDataAdapter(sqlstring, System.Configuration.ConfigurationManager.AppSettings("cnx").ToString)
        ' A missing DiscordId binds as an empty string instead of a null parameter.
        daex.SelectCommand.Parameters.AddWithValue("@discordid", If(DiscordId, String.Empty))
        dt.Clear()
        Try
            daex.Fill(dt)

            If dt.Rows.Count > 0 Then
                Dim vatid As String = dt.Rows(0)("VATID").ToString

                ' The configured base has to end with a slash, since the path is appended
                ' directly.
                Dim request As Net.HttpWebRequest = Net.HttpWebRequest.Create(System.Configuration.ConfigurationManager.AppSettings("vatsimapi") & "api/ratings/" & vatid & "/")
                request.Method = "GET"
                request.ContentType = "application/json"
                Dim response As HttpWebResponse = request.GetResponse
                Dim reader As IO.StreamReader = New IO.StreamReader(response.GetResponseStream)
                ServerResponse = reader.ReadToEnd()
                reader.Close()
                request.GetResponse.Close()
            Else
                ServerResponse = "{Not Found}"
            End If
        Catch ex As Exception
            ServerResponse = "{Error}"
        End Try

        Return Json(ServerResponse, JsonRequestBehavior.AllowGet)
    End Function

    <HttpPost()>
    Function GetVatsimHrsInfo(ByVal DiscordId As String) As ActionResult
        Dim ServerResponse As String = String.Empty
        Dim sqlstring As String = "SELECT VATID FROM STATS WHERE DISCORD_ID=@discordid"
        Dim dt As New DataTable
        Dim daex As New SqlClient.SqlDataAdapter(sqlstring, System.Configuration.ConfigurationManager.AppSettings("cnx").ToString)
        daex.SelectCommand.Parameters.AddWithValue("@discordid", If(DiscordId, String.Empty))
        dt.Clear()
        Try
            daex.Fill(dt)

            If dt.Rows.Count > 0 Then
                Dim vatid As String = dt.Rows(0)("VATID").ToString
                Dim request As HttpWebRequest = HttpWebRequest.Create(System.Configuration.ConfigurationManager.AppSettings("vatsimapi") & "api/ratings/" & vatid & "/rating_times/")
                request.Method = "GET"
                request.ContentType = "application/json"
                Dim response As HttpWebResponse = request.GetResponse
                Dim reader As IO.StreamReader = New IO.StreamReader(response.GetResponseStream)
                ServerResponse = reader.ReadToEnd()
                reader.Close()
                request.GetResponse.Close()
            Else
                ServerResponse = "Not Found"
            End If
        Catch ex As Exception
            ServerResponse = "Error"
        End Try

        Return Json(ServerResponse, JsonRequestBehavior.AllowGet)
    End Function
End Class
End Namespace
