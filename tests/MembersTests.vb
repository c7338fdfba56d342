Imports Xunit

Public Class PilotScoresTests
    ''' <summary>
    ''' Creates an account under a fresh name and signs in with it, returning the browser that holds
    ''' the sign-in cookie. The Get comes first so both postbacks have a form to post.
    ''' </summary>
    Private Shared Function SignedIn() As Site
        Dim browser As New Site()
        Dim user = "member" & Guid.NewGuid().ToString("N")
        browser.Get("Login")
        browser.PostBack("btncreate", "txtuser", user, "txtpassword", "pw")
        browser.PostBack("btnlogin", "txtuser", user, "txtpassword", "pw")
        Return browser
    End Function

    Private Shared Function Total(row As String()) As Double
        ' Cell 8 is total hours. An empty cell maps to -1, so blank totals sort below every real
        ' total instead of making Double.Parse throw.
        Return If(row(8) = "", -1, Double.Parse(row(8)))
    End Function

    <Fact>
    Public Sub SignedOutGoesToLoginSignedInSeesHighestTotalFirst()
        Dim anonymous As New Site()
        anonymous.Get("PilotScores")
        ' The redirect for an anonymous visitor lands on /Login.aspx, with the extension.
        Assert.Equal("/Login.aspx", anonymous.Url.AbsolutePath)
        Site.Member("2000001", "JALTETOR201", 5, 5)
        ' 400 pilot plus 100 ATC hours; the assertion below expects the total cell to read "500".
        Dim high = Site.Member("2000002", "JALTETOR202", 400, 100)
        Dim rows = SignedIn().MemberRows()
        ' Comparing the totals with a descending-sorted copy of themselves checks that the highest
        ' total is listed first.
        Assert.Equal(rows.Select(AddressOf Total).OrderByDescending(Function(t) t), rows.Select(AddressOf Total))
        Assert.Equal("500", rows.First(Function(r) r(2) = high)(8))
    End Sub

    <Fact>
    Public Sub StaleHoursAreFetchedFromTheNetworkAndStored()
        Dim id = Site.Member("1000002", "JALTETOR22", 1, 1)
        ' Moves every row's LAST_UPDATE three hours back. The assertions then expect the 1 pilot
        ' hour inserted above to be replaced by 95.5, and a fresh timestamp to be stored.
        Site.Row("UPDATE STATS SET LAST_UPDATE=datetime('now','localtime','-3 hours')")
        Dim row = SignedIn().MemberRows().First(Function(r) r(2) = id)
        ' Cells 6 to 8 are pilot, ATC and total hours: 95.5 + 0 = 95.5.
        Assert.Equal({"95.5", "0", "95.5"}, row.Skip(6).Take(3))
        Assert.Equal(95.5, Site.Row("SELECT HRS_PILOT FROM STATS WHERE ID=$0", id)(0))
        ' A timestamp within the last hour proves the page wrote a new one rather than keeping the
        ' three-hour-old value.
        Assert.True(CDate(Site.Row("SELECT LAST_UPDATE FROM STATS WHERE ID=$0", id)(0)) > Now.AddHours(-1))
    End Sub

    <Fact>
    Public Sub SortTogglesPagesAndPageSizeChanges()
        ' Twelve members, for example VATID 3000010 with callsign JALTETOR310 and 10 pilot hours.
        ' This is more than one page of ten rows.
        For i = 10 To 21
            Site.Member("30000" & i, "JALTETOR3" & i, i)
        Next
        Dim browser = SignedIn()
        Dim firstPage = browser.MemberRows().Select(Function(r) r(2)).ToList()
        ' The "$" prefix makes PostBack send GridView1 as __EVENTTARGET with Sort$CALLSIGN as the
        ' argument, the same postback a column header sends.
        browser.PostBack("$GridView1", "__EVENTARGUMENT", "Sort$CALLSIGN")
        Dim callsigns = browser.MemberRows().Select(Function(r) r(3)).ToList()
        Assert.Equal(callsigns.Order(StringComparer.Ordinal), callsigns)
        ' Repeating the same sort postback is expected to flip the order to descending.
        browser.PostBack("$GridView1", "__EVENTARGUMENT", "Sort$CALLSIGN")
        callsigns = browser.MemberRows().Select(Function(r) r(3)).ToList()
        Assert.Equal(callsigns.OrderDescending(StringComparer.Ordinal), callsigns)
        browser.PostBack("$GridView1", "__EVENTARGUMENT", "Page$2")
        ' No callsign from the descending first page may reappear on page 2.
        Assert.Empty(browser.MemberRows().Select(Function(r) r(3)).Intersect(callsigns))
        ' Setting DropDownList1 to 25 and posting it as the event target should show up to 25
        ' rows, or fewer when STATS holds fewer.
        browser.PostBack("$DropDownList1", "DropDownList1", "25")
        Dim count = CInt(Site.Row("SELECT count(*) FROM STATS")(0))
        Assert.Equal(Math.Min(count, 25), browser.MemberRows().Count)
        ' firstPage was read before any postback, so it shows the default page size is 10.
        Assert.Equal(10, firstPage.Count)
    End Sub

    <Fact>
    Public Sub EditFillsTheModalAndUpdateReplacesTheRow()
        ' Removes a row left by an earlier run under the callsign the update will use, so the
        ' duplicate-callsign check does not refuse it.
        Site.Row("DELETE FROM STATS WHERE CALLSIGN='JALTETOR4455'")
        Dim id = Site.Member("1000004", "JALTETOR44")
        Dim browser = SignedIn()
        ' RowButton finds the edit button's name in the row that shows this ID. Posting that name
        ' with a value makes it the clicked button.
        browser.PostBack(browser.RowButton(id, "btnedit"))
        Assert.Equal("1000004", browser.Find("txtvatid"))
        ' The callsign box shows only the part after the prefix: "JALTETOR44" appears as "44".
        Assert.Equal("44", browser.Find("txtcallsign"))
        Assert.Equal("Member 1000004", browser.Find("txtname"))
        ' Only the ID's characters from index 24 onward must appear in the label.
        Assert.Contains(id.Substring(24), browser.Find("lblid"))
        Assert.Contains("$('#editingproperties').modal('show')", browser.Html)
        browser.PostBack("btnupdatedetails", "txtcallsign", "4455", "txtname", "Dmitri Ivanov")
        ' The old ID is gone, so the update replaces the row with a new one instead of changing it
        ' in place.
        Assert.Null(Site.Row("SELECT ID FROM STATS WHERE ID=$0", id))
        ' The row is looked up by VATID because its ID changed. "4455" is stored as JALTETOR4455,
        ' and the hours are not the 10000 and 0 that Member inserted, so the update sets them
        ' itself.
        Dim stored = Site.Row("SELECT CALLSIGN, FULLNAME, HRS_PILOT, HRS_ATC FROM STATS WHERE VATID='1000004'")
        Assert.Equal({"JALTETOR4455", "Dmitri Ivanov", 1220.75, 410.0}, stored)
        Assert.Contains("JALTETOR4455", browser.Html)
    End Sub

    <Fact>
    Public Sub UpdateRefusalsShowTheErrorModalAndChangeNothing()
        ' The second member gives the duplicate VATSIM id and duplicate callsign cases a row to
        ' collide with.
        Dim id = Site.Member("1000004", "JALTETOR44")
        Site.Member("1000001", "JALTETOR11")
        Dim browser = SignedIn()
        browser.PostBack(browser.RowButton(id, "btnedit"))
        ' Each case pairs one field change with the text expected in errtext. Apart from that one
        ' field, every post carries valid values.
        For Each refusal In {({"txtname", ""}, "Full Name can not be blank"),
                             ({"txtcallsign", "4"}, "Callsign must be between 2 and 4"),
                             ({"txtvatid", "9999999"}, "does not exist"),
                             ({"txtvatid", "1000001"}, "VATSIM ID entered is already registered"),
                             ({"txtcallsign", "11"}, "callsign is already registered")}
            ' The bad pair comes after the valid fields, and PostBack applies changes in order, so
            ' its value wins. For example, "4" is one character, outside 2 to 4.
            browser.PostBack("btnupdatedetails", {"txtvatid", "1000004", "txtcallsign", "44", "txtname", "Dmitri"}.Concat(refusal.Item1).ToArray())
            Assert.Contains(refusal.Item2, browser.Find("errtext"))
            Assert.Contains("$('#errores').modal('show')", browser.Html)
        Next
        ' A database that refuses the new row keeps the old one, and says so.
        Site.RefusingInserts(Sub() browser.PostBack("btnupdatedetails", "txtvatid", "1000004", "txtcallsign", "44", "txtname", "Dmitri"))
        ' The trigger aborts every insert on STATS. Because an update re-inserts the row, the
        ' refusal must be reported and the old row must stay.
        Assert.Contains("could not be saved", browser.Find("errtext"))
        ' Looking up the original ID still finds the old callsign, so the old row survived the
        ' failed replacement.
        Assert.Equal("JALTETOR44", CStr(Site.Row("SELECT CALLSIGN FROM STATS WHERE ID=$0", id)(0)))
    End Sub

    <Fact>
    Public Sub LoginStatusSignsOut()
        Dim browser = SignedIn()
        Assert.Equal("/PilotScores", browser.Url.AbsolutePath)
        ' The event target becomes LoginStatus1$ctl00, the sign-out control's postback.
        browser.PostBack("$LoginStatus1$ctl00")
        ' SignedIn looks for a cookie whose name ends in AUTH; none is left after sign-out.
        Assert.False(browser.SignedIn())
        Assert.Equal("/Login.aspx", browser.Url.AbsolutePath)
    End Sub
End Class

Public Class PilotsTests
    <Fact>
    Public Sub ListsEveryMemberWithTheTotalWithoutSignIn()
        ' The default 10000 pilot hours plus 2 ATC hours gives the total 10002 checked below.
        Site.Member("2000003", "JALTETOR203", atc:=2)
        Dim browser As New Site()
        browser.Get("Pilots")
        Dim count = CLng(Site.Row("SELECT count(*) FROM STATS")(0))
        ' The expected label text is copied as the page spells it, and the count comes from the
        ' same table.
        Assert.Equal("Total Members Registerd in Club: " & count, browser.Find("lblttlmembers"))
        Assert.Contains(browser.MemberRows(), Function(r) r(3) = "JALTETOR203" AndAlso r(8) = "10002")
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheMember()
        Dim id = Site.Member("2000004", "JALTETOR204")
        Dim browser As New Site()
        browser.Get("Pilots")
        ' The Pilots page needs no sign-in, so a fresh browser can use the delete button directly.
        browser.PostBack(browser.RowButton(id, "btndelete"))
        Assert.Null(Site.Row("SELECT ID FROM STATS WHERE ID=$0", id))
        ' The ID is gone from the page as well as the table, so the grid was redrawn after the
        ' delete.
        Assert.DoesNotContain(id, browser.Html)
    End Sub

    <Fact>
    Public Sub UpdateRefusalsShowTheErrorModalAndChangeNothing()
        Dim id = Site.Member("1000004", "JALTETOR44")
        ' The given email lets the duplicate-email case collide with this row.
        Site.Member("1000001", "JALTETOR11", email:="ana.torres@example.com")
        Dim browser As New Site()
        browser.Get("Pilots")
        browser.PostBack(browser.RowButton(id, "btnedit"))
        ' This page's edit form also requires Discord and email. Each case below overrides exactly
        ' one of these valid values.
        Dim valid = {"txtvatid", "1000004", "txtcallsign", "44", "txtname", "Dmitri", "txtdiscord", "dmitri#1", "txtemail", "dmitri@example.com"}
        For Each refusal In {({"txtname", ""}, "Full Name can not be blank"),
                             ({"txtdiscord", ""}, "Discord ID can not be blank"),
                             ({"txtemail", ""}, "Email address can not be blank"),
                             ({"txtemail", "not an email"}, "Invalid Email Address"),
                             ({"txtcallsign", "4"}, "Callsign must be between 2 and 4"),
                             ({"txtvatid", "9999999"}, "does not exist"),
                             ({"txtvatid", "1000001"}, "VATSIM ID entered is already registered"),
                             ({"txtemail", "ana.torres@example.com"}, "email address is already registered"),
                             ({"txtcallsign", "11"}, "callsign is already registered")}
            browser.PostBack("btnupdatedetails", valid.Concat(refusal.Item1).ToArray())
            Assert.Contains(refusal.Item2, browser.Find("errtext"))
            Assert.Contains("$('#errores').modal('show')", browser.Html)
        Next
        ' A database that refuses the new row keeps the old one, and says so.
        Site.RefusingInserts(Sub() browser.PostBack("btnupdatedetails", valid))
        Assert.Contains("could not be saved", browser.Find("errtext"))
        Assert.Equal("JALTETOR44", CStr(Site.Row("SELECT CALLSIGN FROM STATS WHERE ID=$0", id)(0)))
    End Sub
End Class
