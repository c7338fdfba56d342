Imports System.Web
Imports System.Web.Routing
Imports Microsoft.AspNet.FriendlyUrls

Public Module RouteConfig
    Public Sub RegisterRoutes(ByVal routes As RouteCollection)
        Dim settings = New FriendlyUrlSettings() With {
            .AutoRedirectMode = RedirectMode.Off
        }

        ' With redirects off, .aspx URLs are served directly instead of redirected.
        routes.EnableFriendlyUrls(settings)
    End Sub
End Module
