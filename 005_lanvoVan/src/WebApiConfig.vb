Imports System.Web.Http

Public Module WebApiConfig
    Public Sub Register(ByVal config As System.Web.Http.HttpConfiguration)
        ' Web API routes
        config.MapHttpAttributeRoutes()

        ' This is the fallback route for controllers without attribute routes: api/orders/5 binds
        ' id 5, and api/orders leaves id unset.
        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="api/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )
    End Sub
End Module
