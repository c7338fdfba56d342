Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class ProfileTests
    <Fact>
    Public Sub ProfileShowsRatingsHoursAndOneFlightPerRoute()
        Dim site As New Site()
        ' The page takes the member from vid in the query string. The expected labels are the
        ' values the site shows for member 1000001.
        site.Get("JsonParse?vid=1000001")
        Assert.Equal("15", site.Find("Label1"))
        Assert.Equal("AMAS", site.Find("Label3"))
        Assert.Equal("840.25", site.Find("Label5"))
        Assert.Equal("120.5", site.Find("Label6"))
        ' Column headers are taken in order from the grid's th cells with scope="col".
        Dim header = Regex.Matches(site.Html, "<th scope=""col"">([^<]*)</th>").Select(Function(m) m.Groups(1).Value)
        Assert.Equal({"Type", "Callsign", "Aircraft", "DEP", "ARR", "ALT", "Route", "Filed On"}, header)
        ' The route must appear exactly once, even if the member filed it more than once.
        Assert.Single(Regex.Matches(site.Html, "SFO LAX ANA1"))
        Assert.Contains("<td>JAL104</td><td>A320</td><td>KJFK</td>", site.Html)
    End Sub

    <Fact>
    Public Sub SecondPageOfTheGridHoldsTheOlderRoutes()
        Dim site As New Site()
        site.Get("JsonParse?vid=1000001")
        Assert.DoesNotContain("SEA ANC ANA6", site.Html)
        ' Paging is a grid postback. The test expects the older routes on page 2 and the newest
        ' gone from it.
        site.PostBack("$GridView1", "__EVENTARGUMENT", "Page$2")
        Assert.Contains("SEA ANC ANA6", site.Html)
        Assert.Contains("BFI PAE ANA7", site.Html)
        Assert.DoesNotContain("SFO LAX ANA1", site.Html)
        ' Paging in a session that no longer holds the table keeps the page, with no rows.
        Dim expired As New Site() With {.Html = site.Html, .Url = site.Url}
        expired.PostBack("$GridView1", "__EVENTARGUMENT", "Page$1")
        ' The label keeps its value while the grid comes back with no rows.
        Assert.Equal("840.25", expired.Find("Label5"))
        Assert.DoesNotContain("SFO LAX ANA1", expired.Html)
    End Sub

    <Fact>
    Public Sub MemberWithNoFlightPlansHasProfileAndNoGrid()
        Dim site As New Site()
        site.Get("JsonParse?vid=1000003")
        Assert.Equal("EUD", site.Find("Label4"))
        Assert.Equal("15", site.Find("Label6"))
        ' With no flight plans the grid is not rendered at all, not even as an empty table.
        Assert.DoesNotContain("GridView1", site.Html)
    End Sub

    <Fact>
    Public Sub WithoutVidGoesToUnauthorize()
        Dim site As New Site()
        site.Get("JsonParse")
        ' A missing vid ends on a static page.
        Assert.Equal("/Unauthorize.html", site.Url.AbsolutePath)
        Assert.Contains("Not authorized", site.Html)
    End Sub
End Class

Public Class AirlineStatisticsTests
    <Fact>
    Public Sub ShowsIfrFlightsFiledAfter2022OncePerRouteOfEachMember()
        For Each vatid In {"1000001", "1000002"}
            ' Makes sure STATS has a row for both network ids. Rows inserted here carry only the
            ' VATID.
            If Site.Row("SELECT ID FROM STATS WHERE VATID=$0", vatid) Is Nothing Then Site.Row("INSERT INTO STATS(VATID) VALUES($0)", vatid)
        Next
        ' A second visit in the same session shows the same rows.
        Dim browser As New Site()
        ' Both requests in the array run before any check, and the second shares the first one's
        ' cookies and session.
        For Each html In {browser.Get("AirlineStatistics"), browser.Get("AirlineStatistics")}
            For Each route In {"SFO LAX ANA1", "LAX SFO ANA2", "JFK BOS ANA4", "BOS JFK ANA5", "ORD DTW BEN1"}
                ' Each route that passes the page's filters must appear exactly once.
                Assert.Single(Regex.Matches(html, route))
            Next
            ' These routes fail one of the page's filters and must not appear at all.
            For Each route In {"PAO SQL ANA3", "SEA ANC ANA6", "DPA UGN BEN2"}
                Assert.DoesNotContain(route, html)
            Next
        Next
    End Sub
End Class

Public Class LiveMapTests
    <Fact>
    Public Sub HiddenFieldsCarryDal2163()
        Dim site As New Site()
        site.Get("FMap")
        ' The expected values are those the site shows for DAL2163 from the file named by
        ' VATSIM_DATA.
        Assert.Equal("33.4352", site.Find("plane_latitud"))
        Assert.Equal("-104.3211", site.Find("plane_longitud"))
        Assert.Equal("B738", site.Find("plane_info"))
        Assert.Equal("180", site.Find("plane_hdg"))
        Assert.Equal("KSFO", site.Find("frommylbl"))
        Assert.Equal("KMCO", site.Find("tolbl"))
        Assert.Equal({"28.43", "-81.31"}, {site.Find("tomylat"), site.Find("tomylong")})
    End Sub

    <Fact>
    Public Sub FieldsStayEmptyWhenDal2163IsNotOnline()
        Dim feed = Environment.GetEnvironmentVariable("VATSIM_DATA")
        ' Keeps the file's text so Finally restores it even when an assertion fails, because other
        ' tests read the same file.
        Dim original = File.ReadAllText(feed)
        Try
            ' Renaming the one callsign takes DAL2163 out of the feed and leaves everything else
            ' unchanged.
            File.WriteAllText(feed, original.Replace("DAL2163", "DAL2164"))
            Dim site As New Site()
            site.Get("FMap")
            ' The hidden fields are still rendered, but with empty values.
            Assert.Equal("", site.Find("plane_info"))
            Assert.Equal("", site.Find("frommylbl"))
        Finally
            File.WriteAllText(feed, original)
        End Try
    End Sub
End Class
