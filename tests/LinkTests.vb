Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

Public Class LinkTests
    ''' <summary>Starts linking from the site, signs in at the network's sign-in page as that member, and
    ''' follows the redirects back to the site (in a new session, when not sameSession).</summary>
    Private Shared Sub Link(chatId As String, cid As String, Optional sameSession As Boolean = True)
        Dim browser As New Site()
        browser.Get("SendAuthentication?Id=" & chatId)
        Dim redirectUri = WebUtility.HtmlDecode(Regex.Match(browser.Html, "name=""redirect_uri"" value=""([^""]*)""").Groups(1).Value)
        Assert.Equal(Site.Root & "VatAuthentication", redirectUri)
        Dim signIn = New Uri(browser.Url, "/oauth/authorize?redirect_uri=" & Uri.EscapeDataString(redirectUri) & "&cid=" & cid).ToString()
        If Not sameSession Then browser = New Site()
        browser.Get(signIn)
        Assert.Equal("/VatAuthentication", browser.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub NewMemberIsStoredWithChatIdAndRatings()
        Site.Row("DELETE FROM STATS WHERE VATID='1000003'")
        Link("chat-carla", "1000003")
        Dim stored = Site.Row("SELECT DISCORD_ID, VATRAT_ID, VATRAT_LONG, VATRAT_SHORT, PILOTRAT_ID, PILOTRAT_LONG, PILOTRAT_SHORT, " &
                              "length(CODE) > 0, length(TKN) > 0 FROM STATS WHERE VATID='1000003'")
        Assert.Equal({"chat-carla", "2", "Tower Trainee", "S1", "0", "Basic Member", "NEW", 1L, 1L}, stored)
    End Sub

    <Fact>
    Public Sub ExistingMemberIsUpdatedWithTheNewChatId()
        Dim id = Site.Member("1000001", "JALTETOR11")
        Link("chat-ana-1", "1000001")
        Link("chat-ana-2", "1000001")
        Link("chat-other", "1000001", sameSession:=False)
        Assert.Equal(1L, Site.Row("SELECT count(*) FROM STATS WHERE VATID='1000001'")(0))
        Assert.Equal({"chat-ana-2", "ATPL", "JALTETOR11"}, Site.Row("SELECT DISCORD_ID, PILOTRAT_SHORT, CALLSIGN FROM STATS WHERE ID=$0", id))
    End Sub

    <Fact>
    Public Sub WithoutIdGoesToUnauthorize()
        Dim browser As New Site()
        browser.Get("SendAuthentication")
        Assert.Equal("/Unauthorize.html", browser.Url.AbsolutePath)
    End Sub
End Class
