Imports System.Web.Mvc
Imports System.Web.Routing

Public Module RouteConfig
    Public Sub RegisterRoutes(ByVal routes As RouteCollection)
        routes.IgnoreRoute("{resource}.axd/{*pathInfo}")

        ' MapRoute takes the following parameters, in the specified order:
        ' (1) Route name
        ' (2) URL with parameters
        ' (3) Default values
        routes.MapRoute(
            "Default", ' Route name
            "{controller}/{action}/{id}", ' URL with parameters
            New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional} ' Parameter defaults
        )

    End Sub
End Module
