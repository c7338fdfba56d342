Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

Public Class LoginTests
    ''' <summary>
    ''' Opens the Login page first, because PostBack posts whatever form the current page holds; the
    ''' create button then sends the given user name and password, and the page the site answers
    ''' with is returned.
    ''' </summary>
    Private Shared Function CreateAccount(site As Site, user As String, password As String) As String
        site.Get("Login")
        Return site.PostBack("btncreate", "txtuser", user, "txtpassword", password)
    End Function

    <Fact>
    Public Sub CreateAccountStoresSaltedHash()
        ' The 32 hex digits of a fresh GUID keep the user name unused in the shared database, so
        ' the create always adds a new row.
        Dim user = "pilot" & Guid.NewGuid().ToString("N")
        CreateAccount(New Site(), user, "s3cret")
        Dim stored = Site.Row("SELECT Pwd, salt FROM _Users WHERE Username=$0", user)
        Dim salt = CStr(stored(1))
        ' Only the salt's length is fixed. Its text is read back and reused below to rebuild the
        ' expected hash.
        Assert.Equal(44, salt.Length)
        ' The expected value is SHA-256 over the ASCII bytes of the password followed by the salt,
        ' then Base64. Putting the salt first would give a different hash.
        Dim expected = Convert.ToBase64String(SHA256.HashData(Encoding.ASCII.GetBytes("s3cret" & salt)))
        Assert.Equal(expected, CStr(stored(0)))
    End Sub

    <Fact>
    Public Sub SecondAccountWithSameNameIsNotAdded()
        Dim user = "pilot" & Guid.NewGuid().ToString("N")
        CreateAccount(New Site(), user, "first")
        ' Keeps the first password's hash so the second create can be shown not to overwrite it.
        Dim firstHash As String = Site.Row("SELECT Pwd FROM _Users WHERE Username=$0", user)(0)
        CreateAccount(New Site(), user, "second")
        ' SQLite returns count(*) as Int64, hence 1L. An Integer 1 would not equal the Long.
        Assert.Equal(1L, Site.Row("SELECT count(*) FROM _Users WHERE Username=$0", user)(0))
        Assert.Equal(firstHash, CStr(Site.Row("SELECT Pwd FROM _Users WHERE Username=$0", user)(0)))
    End Sub

    <Fact>
    Public Sub RightPasswordSignsInAndLandsOnPilotScores()
        Dim user = "pilot" & Guid.NewGuid().ToString("N")
        Dim site As New Site()
        CreateAccount(site, user, "s3cret")
        ' The same browser is used, so its cookie container receives the sign-in cookie.
        site.PostBack("btnlogin", "txtuser", user, "txtpassword", "s3cret")
        Assert.True(site.SignedIn())
        Assert.Equal("/PilotScores", site.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub WrongPasswordStaysSignedOutOnLoginPage()
        Dim user = "pilot" & Guid.NewGuid().ToString("N")
        Dim site As New Site()
        CreateAccount(site, user, "s3cret")
        site.PostBack("btnlogin", "txtuser", user, "txtpassword", "wrong")
        Assert.False(site.SignedIn())
        Assert.Equal("/Login", site.Url.AbsolutePath)
        ' The login button is still present, which shows the login form was rendered again rather
        ' than a redirect elsewhere.
        Assert.Contains("id=""btnlogin""", site.Html)
    End Sub
End Class
