Imports Xunit

Public Class FlyMapTests
    <Fact>
    Public Sub Button1ShowsTheDepartureAirport()
        Dim site As New Site()
        Assert.Contains("function fromAirport(code, lat, lng)", site.Get("FlyMap"))
        Assert.DoesNotContain("fromAirport('KSFO'", site.Html)
        Assert.Contains("fromAirport('KSFO',37.6213,-122.37);", site.PostBack("Button1"))
    End Sub
End Class
