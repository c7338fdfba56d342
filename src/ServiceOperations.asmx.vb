Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data
''' <summary>
''' Each WebMethod returns the upstream HTTP body as an unparsed string, leaving JSON handling to
''' the caller. Failures come back as plain sentinel strings instead of faults.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class ServiceOperations
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Maps a DiscordId to the VATID that VatAuthentication stored in STATS, then returns the raw
    ''' body of the ratings endpoint for that id. Callers must tell real data apart from the
    ''' sentinels "Not Found" (no STATS row) and "Error" (any exception in the lookup or the HTTP
    ''' call).
    ''' </summary>
    <WebMethod()>
    Public Function GetVatsimRatingInfo(ByVal DiscordId As String) As String
        Dim info = String.Empty
        Dim dataTable As System.Data.DataTable = New System.Data.DataTable
        Dim dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT VATID FROM STATS WHERE DISCORD_ID=@DiscordId", ConfigurationManager.AppSettings("cnx").ToString)
        ' The query is parameterised. A null DiscordId becomes an empty string, so AddWithValue
        ' never receives Nothing; the query then matches only rows whose DISCORD_ID is empty.
        dataAdapter.SelectCommand.Parameters.AddWithValue("@DiscordId", If(DiscordId, String.Empty))
        dataTable.Clear()
        Try
            ' Fill opens and closes the connection itself, so no explicit Open or Close is needed.
            dataAdapter.Fill(dataTable)
            ' Only the first row is used. If one DiscordId is stored against several VATIDs, the
            ' winner depends on the order in which the server returns the rows.
            If dataTable.Rows.Count > 0 Then
                ' The VATID is appended as a path segment followed by a slash. For example, VATID
                ' 1234567 gives <base>api/ratings/1234567/, so the vatsimapi setting must end in a
                ' slash.
                Dim request As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("vatsimapi") & "api/ratings/" & dataTable.Rows(0).Item("VATID").ToString & "/")
                request.Method = "GET"
                request.ContentType = "application/json"

                ' GetResponse throws a WebException on non-success status codes and on network
                ' failures, and the Catch turns that into "Error".
                Dim response As HttpWebResponse = request.GetResponse()
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream())

                info = sr.ReadToEnd()

                ' Closing the reader also closes the response stream.
                sr.Close()

                request.GetResponse().Close()
            Else
                info = "Not Found"
            End If

        Catch ex As Exception
            ' The exception is discarded, so the caller cannot tell a database failure from an
            ' HTTP one.
            info = "Error"
        End Try

        Return info
    End Function
    ''' <summary>
    ''' Uses the same lookup and the same sentinel results as GetVatsimRatingInfo, but reads the
    ''' rating_times sub-resource for the stored VATID.
    ''' </summary>
    <WebMethod()>
    Public Function GetVatsimHrsInfo(ByVal DiscordId As String) As String
        Dim info = String.Empty
        Dim dataTable As System.Data.DataTable = New System.Data.DataTable
        Dim dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT VATID FROM STATS WHERE DISCORD_ID=@DiscordId", ConfigurationManager.AppSettings("cnx").ToString)
        dataAdapter.SelectCommand.Parameters.AddWithValue("@DiscordId", If(DiscordId, String.Empty))
        dataTable.Clear()
        Try
            dataAdapter.Fill(dataTable)
            If dataTable.Rows.Count > 0 Then
                ' For example, VATID 1234567 gives <base>api/ratings/1234567/rating_times/.
                Dim request As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("vatsimapi") & "api/ratings/" & dataTable.Rows(0).Item("VATID").ToString & "/rating_times/")
                request.Method = "GET"
                request.ContentType = "application/json"

                Dim response As HttpWebResponse = request.GetResponse()
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream())

                info = sr.ReadToEnd()

                sr.Close()

                request.GetResponse().Close()
            Else
                info = "Not Found"
            End If

        Catch ex As Exception
            info = "Error"
        End Try

        Return info
    End Function
    ''' <summary>
    ''' Follows the same flow as GetVatsimRatingInfo. The query asks for page 1 with page_size 1, so
    ''' the body holds at most one flight plan, the first in the API's own ordering.
    ''' </summary>
    <WebMethod()>
    Public Function GetLatestFlightPlan(ByVal DiscordId As String) As String
        Dim info = String.Empty
        Dim dataTable As System.Data.DataTable = New System.Data.DataTable
        Dim dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT VATID FROM STATS WHERE DISCORD_ID=@DiscordId", ConfigurationManager.AppSettings("cnx").ToString)
        dataAdapter.SelectCommand.Parameters.AddWithValue("@DiscordId", If(DiscordId, String.Empty))
        dataTable.Clear()
        Try
            dataAdapter.Fill(dataTable)
            If dataTable.Rows.Count > 0 Then
                ' For VATID 1234567, page=1&page_size=1 is appended after
                ' .../1234567/flight_plans/.
                Dim request As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("vatsimapi") & "api/ratings/" & dataTable.Rows(0).Item("VATID").ToString & "/flight_plans/?page=1&page_size=1")
                request.Method = "GET"
                request.ContentType = "application/json"

                Dim response As HttpWebResponse = request.GetResponse()
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream())

                info = sr.ReadToEnd()

                sr.Close()

                request.GetResponse().Close()
            Else
                info = "Not Found"
            End If

        Catch ex As Exception
            info = "Error"
        End Try

        Return info
    End Function
    ''' <summary>
    ''' Needs no STATS lookup and no DiscordId. It returns the facilities list or "Error", and never
    ''' returns "Not Found".
    ''' </summary>
    <WebMethod()>
    Public Function GetOnlineControllers() As String
        Dim info = String.Empty

        Try
            ' The URL is built from the vatsimapi setting alone, with no per-user path.
            Dim request As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("vatsimapi") & "api/facilities/")
            request.Method = "GET"
            request.ContentType = "application/json"

            Dim response As HttpWebResponse = request.GetResponse()
            Dim sr As StreamReader = New StreamReader(response.GetResponseStream())

            info = sr.ReadToEnd()

            sr.Close()

            request.GetResponse().Close()

        Catch ex As Exception
            info = "Error"
        End Try

        Return info
    End Function
    ''' <summary>
    ''' Same flow as GetLatestFlightPlan but without paging parameters, so the body is whatever the
    ''' endpoint returns when given no page or page_size.
    ''' </summary>
    <WebMethod()>
    Public Function GetAllFlighPlans(ByVal DiscordId As String) As String
        Dim info = String.Empty
        Dim dataTable As System.Data.DataTable = New System.Data.DataTable
        Dim dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT VATID FROM STATS WHERE DISCORD_ID=@DiscordId", ConfigurationManager.AppSettings("cnx").ToString)
        dataAdapter.SelectCommand.Parameters.AddWithValue("@DiscordId", If(DiscordId, String.Empty))
        dataTable.Clear()
        Try
            dataAdapter.Fill(dataTable)
            If dataTable.Rows.Count > 0 Then
                Dim request As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("vatsimapi") & "api/ratings/" & dataTable.Rows(0).Item("VATID").ToString & "/flight_plans/")
                request.Method = "GET"
                request.ContentType = "application/json"

                Dim response As HttpWebResponse = request.GetResponse()
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream())

                info = sr.ReadToEnd()

                sr.Close()

                request.GetResponse().Close()
            Else
                info = "Not Found"
            End If

        Catch ex As Exception
            info = "Error"
        End Try

        Return info
    End Function
    ''' <summary>
    ''' Same lookup and sentinels as the other per-user methods; it returns the atcsessions list for
    ''' the VATID with no paging parameters.
    ''' </summary>
    <WebMethod()>
    Public Function GetAllATCSessions(ByVal DiscordId As String) As String
        Dim info = String.Empty
        Dim dataTable As System.Data.DataTable = New System.Data.DataTable
        Dim dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT VATID FROM STATS WHERE DISCORD_ID=@DiscordId", ConfigurationManager.AppSettings("cnx").ToString)
        dataAdapter.SelectCommand.Parameters.AddWithValue("@DiscordId", If(DiscordId, String.Empty))
        dataTable.Clear()
        Try
            dataAdapter.Fill(dataTable)
            If dataTable.Rows.Count > 0 Then
                Dim request As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("vatsimapi") & "api/ratings/" & dataTable.Rows(0).Item("VATID").ToString & "/atcsessions/")
                request.Method = "GET"
                request.ContentType = "application/json"

                Dim response As HttpWebResponse = request.GetResponse()
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream())

                info = sr.ReadToEnd()

                sr.Close()

                request.GetResponse().Close()
            Else
                info = "Not Found"
            End If

        Catch ex As Exception
            info = "Error"
        End Try

        Return info
    End Function
    ''' <summary>
    ''' Same as GetAllATCSessions, but with page=1&amp;page_size=1, which limits the body to a
    ''' single session.
    ''' </summary>
    <WebMethod()>
    Public Function GetLatestATCSession(ByVal DiscordId As String) As String
        Dim info = String.Empty
        Dim dataTable As System.Data.DataTable = New System.Data.DataTable
        Dim dataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT VATID FROM STATS WHERE DISCORD_ID=@DiscordId", ConfigurationManager.AppSettings("cnx").ToString)
        dataAdapter.SelectCommand.Parameters.AddWithValue("@DiscordId", If(DiscordId, String.Empty))
        dataTable.Clear()
        Try
            dataAdapter.Fill(dataTable)
            If dataTable.Rows.Count > 0 Then
                Dim request As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("vatsimapi") & "api/ratings/" & dataTable.Rows(0).Item("VATID").ToString & "/atcsessions/?page=1&page_size=1")
                request.Method = "GET"
                request.ContentType = "application/json"

                Dim response As HttpWebResponse = request.GetResponse()
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream())

                info = sr.ReadToEnd()

                sr.Close()

                request.GetResponse().Close()
            Else
                info = "Not Found"
            End If

        Catch ex As Exception
            info = "Error"
        End Try

        Return info
    End Function
    ''' <summary>
    ''' Unlike the other methods, this one reads from the vatsimdata base URL rather than vatsimapi,
    ''' fetching the v3 data feed. It touches no database.
    ''' </summary>
    <WebMethod()>
    Public Function GetVatsimCurrentFlights() As String
        Dim info = String.Empty

        Try
            Dim request As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("vatsimdata") & "v3/vatsim-data.json")
            request.Method = "GET"
            request.ContentType = "application/json"

            Dim response As HttpWebResponse = request.GetResponse()
            Dim sr As StreamReader = New StreamReader(response.GetResponseStream())

            ' ReadToEnd buffers the entire feed in memory before it is returned.
            info = sr.ReadToEnd()

            sr.Close()

            request.GetResponse().Close()

        Catch ex As Exception
            info = "Error"
        End Try

        Return info
    End Function
End Class
