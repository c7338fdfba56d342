' Stand-in for the flight network's web API, live data feed and sign-in service, which no run here may
' call: HTTP on 127.0.0.1:5300, serving from the JSON data file named by the first argument (read anew on
' every request) only the endpoints the site calls. Sign-in is a plain form for a member id; it checks no
' password. An unknown member id answers 404, as the real service does.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Web

Module Program
    ReadOnly Codes As New ConcurrentDictionary(Of String, String)
    ReadOnly Tokens As New ConcurrentDictionary(Of String, String)
    Dim dataFile As String

    Sub Main(args As String())
        dataFile = args(0)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:5300/")
        listener.Start()
        Console.WriteLine("Flight-network stand-in on http://127.0.0.1:5300/, data " & dataFile)
        Do
            Dim context = listener.GetContext()
            Try
                Handle(context)
            Catch ex As Exception
                Reply(context, 500, ex.Message)
            End Try
        Loop
    End Sub

    Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim data = JsonNode.Parse(File.ReadAllText(dataFile))
        Dim parts = request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim path = String.Join("/", parts)
        Dim query = request.QueryString
        Dim cid As String = Nothing
        If path = "v3/vatsim-data.json" Then
            Reply(context, 200, data("feed"))
        ElseIf path = "api/facilities" Then
            Reply(context, 200, data("facilities"))
        ElseIf parts.Length >= 3 AndAlso parts(0) = "api" AndAlso parts(1) = "ratings" Then
            Dim member = data("members")(parts(2))
            Dim part = If(parts.Length > 3, parts(3), "profile")
            If member Is Nothing OrElse member(part) Is Nothing Then
                Reply(context, 404, "{""detail"":""Not found.""}")
            ElseIf TypeOf member(part) Is JsonArray Then
                Reply(context, 200, Page(request, member(part).AsArray()))
            Else
                Reply(context, 200, member(part))
            End If
        ElseIf path = "oauth/authorize" AndAlso data("members")(If(query("cid"), "")) IsNot Nothing Then
            Dim code = Guid.NewGuid().ToString("N")
            Codes(code) = query("cid")
            context.Response.Redirect(query("redirect_uri") & "?code=" & code)
            context.Response.Close()
        ElseIf path = "oauth/authorize" Then
            Reply(context, 200, "<html><body><h1>Sign in</h1><form method=""get"" action=""/oauth/authorize"">" &
                  "<input type=""hidden"" name=""redirect_uri"" value=""" & WebUtility.HtmlEncode(query("redirect_uri")) & """>" &
                  "Member id: <input name=""cid""> <button type=""submit"">Sign in</button></form></body></html>", "text/html")
        ElseIf path = "oauth/token" AndAlso request.HttpMethod = "POST" Then
            Dim form = HttpUtility.ParseQueryString(New StreamReader(request.InputStream).ReadToEnd())
            If Codes.TryRemove(If(form("code"), ""), cid) Then
                Dim token = Guid.NewGuid().ToString("N")
                Tokens(token) = cid
                Reply(context, 200, New JsonObject From {{"token_type", "Bearer"}, {"expires_in", 3600}, {"access_token", token}})
            Else
                Reply(context, 400, "{""error"":""invalid_grant""}")
            End If
        ElseIf path = "api/user" AndAlso Tokens.TryGetValue(If(request.Headers("Authorization"), "").Replace("Bearer ", ""), cid) Then
            Reply(context, 200, New JsonObject From {{"data", data("members")(cid)("user").DeepClone()}})
        ElseIf path = "api/user" Then
            Reply(context, 401, "{""detail"":""Authentication credentials were not provided.""}")
        Else
            Reply(context, 404, "{""detail"":""Not found.""}")
        End If
    End Sub

    ' A list answers one page: page and page_size from the query (1 and 20 when absent).
    Function Page(request As HttpListenerRequest, items As JsonArray) As JsonObject
        Dim number = CInt(If(request.QueryString("page"), "1"))
        Dim size = CInt(If(request.QueryString("page_size"), "20"))
        Dim url = request.Url.GetLeftPart(UriPartial.Path)
        Return New JsonObject From {
            {"count", items.Count},
            {"next", If(number * size < items.Count, $"{url}?page={number + 1}&page_size={size}", Nothing)},
            {"previous", If(number > 1, $"{url}?page={number - 1}&page_size={size}", Nothing)},
            {"results", New JsonArray(items.Skip((number - 1) * size).Take(size).Select(Function(i) i.DeepClone()).ToArray())}}
    End Function

    Sub Reply(context As HttpListenerContext, status As Integer, body As Object, Optional type As String = "application/json")
        Dim bytes = Encoding.UTF8.GetBytes(If(TypeOf body Is JsonNode, DirectCast(body, JsonNode).ToJsonString(), CStr(body)))
        context.Response.StatusCode = status
        context.Response.ContentType = type
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Module
