Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class CallSignTests
    Private Shared Sub Apply(browser As Site, vatid As String, callsign As String, email As String, ParamArray changes() As String)
        browser.PostBack("btnrequest", {"txtvatsimid", vatid, "txtcallsign", callsign, "txtfirstname", "Applicant " & vatid,
                                        "txtlastname", "chat" & vatid, "txtemail", email}.Concat(changes).ToArray())
    End Sub

    ''' <summary>The files of the messages in the SMTP stand-in's Maildir that carry this callsign.</summary>
    Private Shared Function Mails(callsign As String) As String()
        Return Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("MAILDIR"), "new")).
            Where(Function(f) File.ReadAllText(f).Contains(callsign)).ToArray()
    End Function

    <Fact>
    Public Sub OwnCallsignIsStoredShownAndMailed()
        Site.Row("DELETE FROM STATS WHERE VATID='1000003' OR CALLSIGN='JALTETOR7001' OR EMAIL='carla.weiss@example.com'")
        Array.ForEach(Mails("JALTETOR7001"), AddressOf File.Delete)
        Dim browser As New Site()
        browser.Get("APICallSignRequest")
        Apply(browser, "1000003", "7001", "carla.weiss@example.com")
        Assert.Contains("<strong>JALTETOR7001</strong>", browser.Find("lblmessage"))
        Dim stored = Site.Row("SELECT CALLSIGN, EMAIL, DISCORD, HRS_PILOT, HRS_ATC FROM STATS WHERE VATID='1000003'")
        Assert.Equal({"JALTETOR7001", "carla.weiss@example.com", "chat1000003", 0.0, 15.0}, stored)
        Dim sent = Mails("JALTETOR7001").Select(AddressOf File.ReadAllText)
        Assert.Equal(2, sent.Count)
        Assert.Contains(sent, Function(m) m.Contains("To: support@torvevia.example") AndAlso m.Contains("VATSIM ID: 1000003"))
        Assert.Contains(sent, Function(m) m.Contains("X-RcptTo: carla.weiss@example.com, support@torvevia.example"))
    End Sub

    <Fact>
    Public Sub RandomCallsignIsChosenStoredInTheExistingRowAndShown()
        Dim id = Site.Member("1000001", "JALTETOR11")
        Dim browser As New Site()
        browser.Get("APICallSignRequest")
        browser.PostBack("$lnkcheked")
        Assert.Matches("<input[^>]*disabled[^>]*txtcallsign|<input[^>]*txtcallsign[^>]*disabled", browser.Html)
        Apply(browser, "1000001", "", "ana.random@example.com")
        Dim callsign = CStr(Site.Row("SELECT CALLSIGN FROM STATS WHERE ID=$0", id)(0))
        Assert.Matches("^JALTETOR[1-9][0-9]+$", callsign)
        Assert.NotEqual("JALTETOR11", callsign)
        Assert.Contains("<strong>" & callsign & "</strong>", browser.Find("lblmessage"))
        Assert.Equal(2, Mails(callsign).Length)
    End Sub

    <Fact>
    Public Sub RefusalsShowTheModalAndStoreNothing()
        Site.Member("1000002", "JALTETOR22", email:="ben.okafor@example.com")
        Site.Row("DELETE FROM STATS WHERE VATID='1000004'")
        Dim count = Site.Row("SELECT count(*) FROM STATS")(0)
        Dim browser As New Site()
        browser.Get("APICallSignRequest")
        For Each refusal In {({"txtfirstname", ""}, "Full Name cannot be blank"),
                             ({"txtlastname", ""}, "Discord ID cannot be blank"),
                             ({"txtemail", ""}, "Email address cannot be blank"),
                             ({"txtemail", "not an email"}, "Invalid Email Address"),
                             ({"txtcallsign", "10"}, "Requested Callsign is reserved"),
                             ({"txtcallsign", "0123"}, "Call sign cannot start with 0"),
                             ({"txtcallsign", "ab12"}, "Requested Callsign is reserved"),
                             ({"txtcallsign", "22"}, "Callsign requested is already assigned"),
                             ({"txtemail", "Ben.Okafor@example.com"}, "email address entered is already registered"),
                             ({"txtvatsimid", "9999999"}, "VATSIM ID entered does not exist")}
            Apply(browser, "1000004", "7002", "applicant7002@example.com", refusal.Item1)
            Assert.Contains(refusal.Item2, browser.Find("ptextmodal"))
            Assert.Contains("$('#modalalerts').modal('show')", browser.Html)
        Next
        ' A database that refuses the new row: refused too, and nothing is mailed.
        Site.RefusingInserts(Sub() Apply(browser, "1000004", "7002", "applicant7002@example.com"))
        Assert.Contains("could not be stored", browser.Find("ptextmodal"))
        Assert.Empty(Mails("JALTETOR7002"))
        Assert.Equal(count, Site.Row("SELECT count(*) FROM STATS")(0))
        Assert.Null(Site.Row("SELECT ID FROM STATS WHERE CALLSIGN='JALTETOR7002'"))
    End Sub

    <Fact>
    Public Sub CloseHidesTheModal()
        Dim browser As New Site()
        browser.Get("APICallSignRequest")
        Apply(browser, "1000004", "7003", "")
        Assert.Contains("btn-danger", Regex.Match(browser.Html, "<input[^>]*btnclosedialog[^>]*>").Value)
        browser.PostBack("btnclosedialog")
        Assert.Contains("$('#modalalerts').modal('hide')", browser.Html)
        Assert.DoesNotContain("btn-danger", Regex.Match(browser.Html, "<input[^>]*btnclosedialog[^>]*>").Value)
    End Sub
End Class
