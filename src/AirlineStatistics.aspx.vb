' Builds a table of pilots' IFR flight plans and shows it in a paged grid. On the first request
' the page reads each distinct pilot ID from the STATS table. For each pilot it fetches flight
' plans as JSON from a configured URL, keeps one row per route, filters them and appends them to a
' table held in session. Paging postbacks only change the page index and rebind from that session
' table, so no database or web calls are made again.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

''' <summary>
''' Session("finaldt") holds the merged flights. A fresh load builds it anew; paging postbacks rebind
''' from it and do not fetch again.
''' </summary>
Public Class AirlineStatistics
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The cnx, pilotratings and flightplans keys must exist in appSettings, because calling
    ''' ToString on a missing key throws while the page instance is being created.
    ''' </summary>
    Dim cnn As String = ConfigurationManager.AppSettings.Item("cnx").ToString()
    Dim PilotRating As String = ConfigurationManager.AppSettings.Item("pilotratings").ToString
    Dim PilotFlights As String = ConfigurationManager.AppSettings.Item("flightplans").ToString
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not (Page.IsPostBack) Then
            PullData()
            FillFlights()
        End If
    End Sub

    Private Sub GridView1_PageIndexChanging(sender As Object, e As GridViewPageEventArgs) Handles GridView1.PageIndexChanging
        ' The new index must be set before rebinding, or the grid would show the old page again.
        GridView1.PageIndex = e.NewPageIndex
        FillFlights()
    End Sub


    Private Function FillFlights()
        Dim DV As DataView
        Dim flights As DataTable = TryCast(Session("finaldt"), DataTable)
        ' An expired or never-filled session gives an empty table, so the grid binds with no rows
        ' instead of failing.
        If flights Is Nothing Then flights = New DataTable
        DV = flights.DefaultView
        GridView1.DataSource = DV
        GridView1.DataBind()
        Return True
    End Function

    Private Function PullData()
        Dim DT As New DataTable
        Dim SQL As String = "SELECT DISTINCT VATID FROM STATS"
        Dim DA As New SqlDataAdapter(SQL, cnn)
        Dim finaldt As DataTable
        ' Cleared first so that the first pilot who returns data defines the accumulated table's
        ' columns below.
        Session("finaldt") = Nothing
        DT.Clear()
        Try
            DA.Fill(DT)

            If DT.Rows.Count > 0 Then
                For i As Integer = 0 To DT.Rows.Count - 1
                    Dim pilotid As String = DT.Rows(i).Item("VATID")
                    Dim getresponse As HttpWebResponse = Nothing
                    Dim resultstring As String = String.Empty

                    Try
                        ' The flightplans setting is a URL template whose {PilotId} placeholder is
                        ' replaced with each pilot's ID.
                        Dim request As HttpWebRequest = WebRequest.Create(PilotFlights.Replace("{PilotId}", pilotid))
                        getresponse = request.GetResponse()
                        Dim streamreader As StreamReader = New StreamReader(getresponse.GetResponseStream())
                        resultstring = streamreader.ReadToEnd()
                        Dim convertjson = JObject.Parse(resultstring)
                        Dim resultjson = convertjson.GetValue("results")
                        Dim results = resultjson.ToObject(Of DataTable)()
                        ' Keeps the first row of each Route group, so a pilot with three plans on
                        ' one route contributes one row; CopyToDataTable throws on an empty
                        ' result, and the inner Catch then moves on to the next pilot.
                        Dim querynew = From b In results
                                       Group b By grp = b.Field(Of String)("Route") Into Group
                                       Select Group.First()

                        finaldt = querynew.CopyToDataTable()
                        If IsNothing(Session("finaldt")) Then
                            ' Clone copies only the columns, giving an empty accumulator shaped
                            ' like the first successful pilot's results.
                            Session("finaldt") = finaldt.Clone

                        End If
                        Dim mydt As DataTable = Session("finaldt")
                        ' Keeps only IFR plans filed after a fixed cutoff date; the comparisons
                        ' rely on late binding of the row items.
                        Dim filtered = From rw In finaldt.AsEnumerable
                                       Take finaldt.Rows.Count
                                       Where rw.Item("filed") > #1/11/2022# AndAlso rw.Item("flight_type") = "IFR"
                        ' Appends this pilot's rows to the shared session table, so results build
                        ' up across loop iterations.
                        filtered.CopyToDataTable(mydt, LoadOption.OverwriteChanges)
                        Session("finaldt") = mydt
                    Catch ex As Exception

                    Finally
                        ' Closing in Finally releases the response even when parsing or filtering
                        ' throws.
                        If Not IsNothing(getresponse) Then getresponse.Close()
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try
    End Function
End Class
