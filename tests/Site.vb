Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Xunit

' The tests share the site's one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A browser for the started site: cookies, redirects, and form postbacks.</summary>
Public Class Site
    Public Const Root As String = "http://127.0.0.1:8080/"
    Public ReadOnly Cookies As New CookieContainer()
    Private ReadOnly client As HttpClient
    Public Html As String = ""
    Public Url As Uri

    Public Sub New()
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies}) With {.BaseAddress = New Uri(Root)}
    End Sub

    Public Function [Get](path As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, path))
    End Function

    Public Function Post(path As String, fields As IEnumerable(Of KeyValuePair(Of String, String))) As String
        Return Send(New HttpRequestMessage(HttpMethod.Post, path) With {.Content = New FormUrlEncodedContent(fields)})
    End Function

    Private Function Send(request As HttpRequestMessage) As String
        Dim response = client.SendAsync(request).Result
        Url = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    ''' <summary>Posts the current page's form back as a full postback: its fields, the changes given, and the
    ''' button or event target (a name that starts with "$" is an __EVENTTARGET).</summary>
    Public Function PostBack(button As String, ParamArray changes() As String) As String
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim name = Attr(m.Value, "name"), type = If(Attr(m.Value, "type"), "text")
            If name Is Nothing OrElse type = "submit" OrElse (type = "checkbox" AndAlso Not m.Value.Contains("checked")) OrElse m.Value.Contains("disabled=") Then Continue For
            fields(name) = WebUtility.HtmlDecode(If(Attr(m.Value, "value"), ""))
        Next
        For Each m As Match In Regex.Matches(Html, "<select[^>]*name=""([^""]+)""[\s\S]*?</select>")
            Dim selected = Regex.Match(m.Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not selected.Success Then selected = Regex.Match(m.Value, "<option value=""([^""]*)""")
            fields(m.Groups(1).Value) = selected.Groups(1).Value
        Next
        For i = 0 To changes.Length - 1 Step 2
            fields(changes(i)) = changes(i + 1)
        Next
        If button.StartsWith("$") Then
            fields("__EVENTTARGET") = button.Substring(1)
        Else
            fields(button) = "x"
        End If
        Dim action = WebUtility.HtmlDecode(Attr(Regex.Match(Html, "<form[^>]*>").Value, "action"))
        Return Post(New Uri(Url, action).ToString(), fields)
    End Function

    ''' <summary>The value of the input, or the text of the element, with this id on the current page.</summary>
    Public Function Find(id As String) As String
        Dim input = Regex.Match(Html, "<input[^>]*\sid=""" & id & """[^>]*>")
        If input.Success Then Return WebUtility.HtmlDecode(If(Attr(input.Value, "value"), ""))
        Dim element = Regex.Match(Html, "<(\w+)[^>]*\sid=""" & id & """[^>]*>([\s\S]*?)</\1>")
        Return If(element.Success, WebUtility.HtmlDecode(element.Groups(2).Value), Nothing)
    End Function

    ''' <summary>The cells of each member row of GridView1 on the current page: edit, delete, ID, callsign,
    ''' name, network id, pilot, ATC and total hours, chat name.</summary>
    Public Function MemberRows() As List(Of String())
        Return Regex.Matches(Html, "<tr>([\s\S]*?)</tr>").Where(Function(r) r.Value.Contains("btnedit")).Select(
            Function(r) Regex.Matches(r.Value, "<td>([\s\S]*?)</td>").Select(
                Function(c) WebUtility.HtmlDecode(c.Groups(1).Value).Trim().Replace(ChrW(160), "")).ToArray()).ToList()
    End Function

    ''' <summary>The name of a button in the grid row that shows this text.</summary>
    Public Function RowButton(rowText As String, button As String) As String
        Dim row = Html.Split("<tr>").First(Function(r) r.Contains(rowText))
        Return Regex.Match(row, "name=""([^""]*\$" & button & ")""").Groups(1).Value
    End Function

    ''' <summary>A new member row in STATS (rows with the same network id or callsign go first); its ID. Its
    ''' hours put it on the first page of the member grids, sorted by total hours.</summary>
    Public Shared Function Member(vatid As String, callsign As String, Optional pilot As Double = 10000, Optional atc As Double = 0,
                                  Optional email As String = Nothing) As String
        Row("DELETE FROM STATS WHERE VATID=$0 OR CALLSIGN=$1", vatid, callsign)
        Row("INSERT INTO STATS(VATID,CALLSIGN,FULLNAME,EMAIL,DISCORD,HRS_PILOT,HRS_ATC) VALUES($0,$1,$2,$3,$4,$5,$6)",
            vatid, callsign, "Member " & vatid, If(email, vatid & "@example.com"), "chat" & vatid, pilot, atc)
        Return CStr(Row("SELECT ID FROM STATS WHERE VATID=$0", vatid)(0))
    End Function

    ''' <summary>Runs the action while the database refuses every new row in STATS.</summary>
    Public Shared Sub RefusingInserts(action As Action)
        Row("CREATE TRIGGER refuse_insert BEFORE INSERT ON STATS BEGIN SELECT RAISE(ABORT, 'insert refused'); END")
        Try
            action()
        Finally
            Row("DROP TRIGGER refuse_insert")
        End Try
    End Sub

    Public Function SignedIn() As Boolean
        Return Cookies.GetCookies(New Uri(Root)).Any(Function(c) c.Name.EndsWith("AUTH"))
    End Function

    ''' <summary>The first row of a query on the SQL Server stand-in's database file (run.sh names it).</summary>
    Public Shared Function Row(sql As String, ParamArray args() As Object) As Object()
        Using db As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("TESTMASTER_DB"))
            db.Open()
            db.CreateFunction(Of String)("newid", Function() Guid.NewGuid().ToString())
            db.CreateFunction(Of String)("getdate", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            Dim cmd = db.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("$" & i, args(i))
            Next
            Using reader = cmd.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                Return values
            End Using
        End Using
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        Dim m = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function
End Class
