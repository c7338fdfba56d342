' Stand-in for Microsoft.AspNet.FriendlyUrls, which no registry serves here. It holds only what
' RouteConfig.vb calls: an extensionless URL such as /PilotScores is served by ~/PilotScores.aspx
' when that file exists; every other URL goes on to the next route. With RedirectMode.Off, .aspx
' URLs are served directly.
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Routing

Namespace Microsoft.AspNet.FriendlyUrls

    Public Enum RedirectMode
        Off
    End Enum

    Public Class FriendlyUrlSettings
        Public Property AutoRedirectMode As RedirectMode
    End Class

    Public Module RouteCollectionExtensions
        <System.Runtime.CompilerServices.Extension()>
        Public Sub EnableFriendlyUrls(routes As RouteCollection, settings As FriendlyUrlSettings)
            routes.Add(New FriendlyUrlRoute())
        End Sub
    End Module

    Friend Class FriendlyUrlRoute
        Inherits RouteBase

        Public Overrides Function GetRouteData(httpContext As HttpContextBase) As RouteData
            Dim path As String = httpContext.Request.AppRelativeCurrentExecutionFilePath.TrimEnd("/"c)
            If path.Length < 3 OrElse VirtualPathUtility.GetExtension(path) <> "" Then Return Nothing
            Dim page As String = path & ".aspx"
            If Not HostingEnvironment.VirtualPathProvider.FileExists(page) Then Return Nothing
            Return New RouteData(Me, New PageRouteHandler(page))
        End Function

        Public Overrides Function GetVirtualPath(requestContext As RequestContext, values As RouteValueDictionary) As VirtualPathData
            Return Nothing
        End Function
    End Class

End Namespace
