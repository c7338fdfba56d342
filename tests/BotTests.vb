Imports System.Text.Json
Imports System.Xml.Linq
Imports Xunit

Public Class BotTests
    Private Shared Function WebMethod(name As String, ParamArray fields() As String) As String
        Dim pairs = Enumerable.Range(0, fields.Length \ 2).Select(Function(i) KeyValuePair.Create(fields(2 * i), fields(2 * i + 1)))
        Return XDocument.Parse(New Site().Post("ServiceOperations.asmx/" & name, pairs)).Root.Value
    End Function

    Private Shared Function ChatMember() As String
        Site.Member("1000004", "JALTETOR44")
        Site.Row("UPDATE STATS SET DISCORD_ID='chat-dmitri' WHERE VATID='1000004'")
        Return "chat-dmitri"
    End Function

    <Fact>
    Public Sub WebMethodsAnswerForTheMemberOfAChatIdOrNotFound()
        Dim chat = ChatMember()
        Dim answer = Function(name As String) JsonDocument.Parse(WebMethod(name, "DiscordId", chat)).RootElement
        Assert.Equal(1000004, answer("GetVatsimRatingInfo").GetProperty("id").GetInt32())
        Assert.Equal(1220.75, answer("GetVatsimHrsInfo").GetProperty("pilot").GetDouble())
        Assert.Equal("DAL2163", answer("GetLatestFlightPlan").GetProperty("results")(0).GetProperty("callsign").GetString())
        Assert.Equal(1, answer("GetAllFlighPlans").GetProperty("count").GetInt32())
        Assert.Equal(2, answer("GetAllATCSessions").GetProperty("results").GetArrayLength())
        Assert.Equal(1, answer("GetLatestATCSession").GetProperty("results").GetArrayLength())
        For Each name In {"GetVatsimRatingInfo", "GetVatsimHrsInfo", "GetLatestFlightPlan", "GetAllFlighPlans", "GetAllATCSessions", "GetLatestATCSession"}
            Assert.Equal("Not Found", WebMethod(name, "DiscordId", "nobody-" & Guid.NewGuid().ToString()))
        Next
    End Sub

    <Fact>
    Public Sub WebMethodsAnswerTheNetworksData()
        Assert.Contains("Clearance Delivery", WebMethod("GetOnlineControllers"))
        Dim feed = JsonDocument.Parse(WebMethod("GetVatsimCurrentFlights")).RootElement
        Assert.Contains(feed.GetProperty("pilots").EnumerateArray(), Function(p) p.GetProperty("callsign").GetString() = "JAL101")
    End Sub

    <Fact>
    Public Sub MvcIndexAndActionsAnswerAsJson()
        Dim chat = ChatMember()
        Dim browser As New Site()
        Assert.Contains("<h1>Discord operations</h1>", browser.Get("DiscordOperations"))
        Dim action = Function(name As String, id As String) JsonSerializer.Deserialize(Of String)(
            browser.Post("DiscordOperations/" & name, {KeyValuePair.Create("DiscordId", id)}))
        Assert.Equal("USA", JsonDocument.Parse(action("GetVatsimRatingInfo", chat)).RootElement.GetProperty("division").GetString())
        Assert.Equal(410.0, JsonDocument.Parse(action("GetVatsimHrsInfo", chat)).RootElement.GetProperty("atc").GetDouble())
        Assert.Equal("{Not Found}", action("GetVatsimRatingInfo", "nobody"))
        Assert.Equal("Not Found", action("GetVatsimHrsInfo", "nobody"))
    End Sub
End Class
