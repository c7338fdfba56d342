' Shows a pilot's profile, rating counts and flight plans, fetched from three JSON endpoints named
' in app settings and keyed by the "vid" query string value. On the first request the page blanks
' every label, then GetData calls the three endpoints in turn, fills labels from fields of each
' JSON object, and keeps one flight plan per route in Session("dt"). FillFlights binds the grid
' from that session table, so paging rebinds without calling the endpoints again. The RowDataBound
' handler hides and renames cells by position, so it depends on the column order of the table
' built from the "results" array.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Web.UI
Imports System.Web.UI.WebControls


Imports Newtonsoft.Json.Linq

Public Class JsonParse
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Read when each page instance is created, so a missing key makes ToString throw before
    ''' Page_Load runs. The id is appended to PilotInfo, while the other two URLs get it by
    ''' replacing "{PilotId}".
    ''' </summary>
    Dim PilotInfo As String = ConfigurationManager.AppSettings("pilotinfo").ToString
    Dim PilotRating As String = ConfigurationManager.AppSettings("pilotratings").ToString
    Dim PilotFlights As String = ConfigurationManager.AppSettings("flightplans").ToString

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Only the first request loads data; paging postbacks rebind from the session table
        ' instead.
        If Not IsPostBack Then
            Dim str As String = Request.QueryString("vid")
            ' A request with "?vid=" gives an empty string, not Nothing, so only a missing
            ' parameter redirects.
            If IsNothing(str) Then
                Response.Redirect("Unauthorize.html")
                Exit Sub
            End If
            ' Blanks the labels first, so any label that GetData never reaches because a request
            ' fails stays empty.
            ClearControls(Me)
            GetData(str)

        End If


    End Sub
    ''' <summary>
    ''' Recurses depth-first through the control tree, clearing each Label and not descending into a
    ''' Label's own children.
    ''' </summary>
    Public Function ClearControls(ctrl As Control)
        If TypeOf ctrl Is Label Then
            TryCast(ctrl, Label).Text = String.Empty
        Else
            For Each child As Control In ctrl.Controls
                ClearControls(child)
            Next
        End If

    End Function
    Private Sub GridView1_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles GridView1.RowDataBound
        ' Hides the same positions in header and data rows so headers stay over their columns;
        ' footer and pager rows are untouched.
        If (e.Row.RowType = DataControlRowType.DataRow Or e.Row.RowType = DataControlRowType.Header) Then


            ' Positions are fixed, so a flights table with fewer than 22 columns throws here. The
            ' columns left visible are 3, 4, 5, 7, 8, 9, 12 and 18, the ones renamed below.
            e.Row.Cells(0).Visible = False
            e.Row.Cells(1).Visible = False
            e.Row.Cells(2).Visible = False
            e.Row.Cells(6).Visible = False
            e.Row.Cells(11).Visible = False
            e.Row.Cells(10).Visible = False
            e.Row.Cells(13).Visible = False
            e.Row.Cells(14).Visible = False
            e.Row.Cells(15).Visible = False
            e.Row.Cells(16).Visible = False
            e.Row.Cells(17).Visible = False
            e.Row.Cells(19).Visible = False
            e.Row.Cells(20).Visible = False
            e.Row.Cells(21).Visible = False

            If e.Row.RowType = DataControlRowType.Header Then
                e.Row.Cells(3).Text = "Type"
                e.Row.Cells(4).Text = "Callsign"
                e.Row.Cells(5).Text = "Aircraft"
                e.Row.Cells(7).Text = "DEP"
                e.Row.Cells(8).Text = "ARR"
                e.Row.Cells(9).Text = "ALT"
                e.Row.Cells(12).Text = "Route"
                e.Row.Cells(18).Text = "Filed On"
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sets the new page before rebinding so that the bind shows that slice of the session table.
    ''' </summary>
    Private Sub GridView1_PageIndexChanging(sender As Object, e As GridViewPageEventArgs) Handles GridView1.PageIndexChanging

        GridView1.PageIndex = e.NewPageIndex
        FillFlights()

    End Sub

    ''' <summary>
    ''' Runs the three requests in order inside one Try, so an exception at any step skips every
    ''' later label and the grid bind. It returns True in every case.
    ''' </summary>
    Private Function GetData(IdPilot As String)

        Dim Id As String = Nothing
        Dim Rating As String = Nothing
        Dim ReqReader As StreamReader
        Dim reqResponse As HttpWebResponse = Nothing
        ' Escaping keeps characters in the id from changing the URL; for example "a b" becomes
        ' "a%20b" and "x/y" becomes "x%2Fy".
        Dim PilotIdPart As String = Uri.EscapeDataString(IdPilot)
        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(PilotInfo & PilotIdPart), HttpWebRequest)

        Try
            ' For HTTP error statuses GetResponse throws a WebException rather than returning a
            ' response.
            reqResponse = DirectCast(req.GetResponse(), HttpWebResponse)

            If IsNothing(reqResponse) Then

                Return True

            End If


            ReqReader = New StreamReader(reqResponse.GetResponseStream())
            Dim UserInfo As String = ReqReader.ReadToEnd()

            ' Each field reparses the whole response text; a missing key gives a null token from
            ' Item.
            Id = CStr(JObject.Parse(UserInfo).Item("id"))

            Rating = CStr(JObject.Parse(UserInfo).Item("pilotrating"))

            Dim RegDate = CStr(JObject.Parse(UserInfo).Item("reg_date"))

            Dim Region = CStr(JObject.Parse(UserInfo).Item("region"))

            Dim Division = CStr(JObject.Parse(UserInfo).Item("division"))

            Dim LastRatingChange = CStr(JObject.Parse(UserInfo).Item("lastratingchange"))

            ReqReader.Close()

            Label1.Text = Rating
            Label2.Text = RegDate
            Label3.Text = Region
            Label4.Text = Division
            '-------------------------------------------------------------
            req = DirectCast(WebRequest.Create(PilotRating.Replace("{PilotId}", PilotIdPart)), HttpWebRequest)
            reqResponse = DirectCast(req.GetResponse(), HttpWebResponse)
            ReqReader = New StreamReader(reqResponse.GetResponseStream())
            Dim strRatings As String = ReqReader.ReadToEnd()

            Dim pilot = JObject.Parse(strRatings).Item("pilot")
            Dim atc = JObject.Parse(strRatings).Item("atc")
            Dim s1 = JObject.Parse(strRatings).Item("s1")
            Dim s2 = JObject.Parse(strRatings).Item("s2")
            Dim s3 = JObject.Parse(strRatings).Item("s3")
            Dim c1 = JObject.Parse(strRatings).Item("c1")
            Dim c2 = JObject.Parse(strRatings).Item("c2")
            Dim c3 = JObject.Parse(strRatings).Item("c3")
            Dim i1 = JObject.Parse(strRatings).Item("i1")
            Dim i2 = JObject.Parse(strRatings).Item("i2")
            Dim i3 = JObject.Parse(strRatings).Item("i3")
            Dim sup = JObject.Parse(strRatings).Item("sup")
            Dim adm = JObject.Parse(strRatings).Item("adm")
            ReqReader.Close()

            Label5.Text = pilot
            Label6.Text = atc
            Label7.Text = s1
            Label8.Text = s2
            Label9.Text = s3
            Label10.Text = c1
            Label11.Text = c2
            Label12.Text = c3
            Label13.Text = i1
            Label14.Text = i2
            Label15.Text = i3
            Label16.Text = sup
            Label17.Text = adm
            '------------------------Get Flight plans------------------------------------------------------

            req = DirectCast(WebRequest.Create(PilotFlights.Replace("{PilotId}", PilotIdPart)), HttpWebRequest)
            reqResponse = DirectCast(req.GetResponse(), HttpWebResponse)
            ReqReader = New StreamReader(reqResponse.GetResponseStream())
            Dim Flights As String = ReqReader.ReadToEnd()
            Dim count As Integer = CInt(JObject.Parse(Flights).Item("count"))

            ' The converter builds the table's columns from the JSON objects' properties, and
            ' their order sets the cell positions used in GridView1_RowDataBound.
            Dim flightplans = JObject.Parse(Flights).Item("results").ToObject(Of DataTable)

            ' Keeps only the first plan for each distinct Route, in order of first appearance. For
            ' example, routes A, B, A give two rows. An empty results list throws here, and the grid
            ' is not bound.
            Dim query = (From a In flightplans
                         Group a By route = a.Field(Of String)("Route") Into Group
                        Select Group.First()).CopyToDataTable()


            ' Stored per session so that FillFlights can rebind on paging postbacks without
            ' calling the endpoints again.
            Session("dt") = query


            FillFlights()




        Catch ex As Exception


        Finally
            ' Runs on both success and failure, closing whichever response reqResponse holds at
            ' that point.
            If Not IsNothing(reqResponse) Then reqResponse.Close()
        End Try


        Return True

    End Function

    ''' <summary>
    ''' Binds through the table's DefaultView; the grid then shows only the rows for its current
    ''' PageIndex.
    ''' </summary>
    Private Function FillFlights()
        Dim dv As DataView
        ' If the session has expired, Session("dt") is Nothing, and an empty table binds.
        Dim flights As DataTable = TryCast(Session("dt"), DataTable)
        If flights Is Nothing Then flights = New DataTable
        dv = flights.DefaultView
        GridView1.DataSource = dv
        GridView1.DataBind()
        Return True
    End Function


End Class
