Imports System.Web.Http
Imports System.Web.Routing

Namespace Global.RnDSuiteBackend
    Public Class RouteConfig
        ''' Controllers have several GET actions each, so the action name is part of the route.
        Public Shared Sub RegisterRoutes(ByVal routes As RouteCollection)
            routes.MapHttpRoute(
                name:="DefaultApi",
                routeTemplate:="api/{controller}/{action}/{id}",
                defaults:=New With {.id = RouteParameter.Optional})
        End Sub
    End Class
End Namespace
