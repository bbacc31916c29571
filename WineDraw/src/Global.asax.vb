Imports System.Web.Mvc
Imports System.Web.Routing

Public Class MvcApplication
    Inherits System.Web.HttpApplication

    Sub Application_Start()
        ' Leaves .axd handler requests to ASP.NET.
        RouteTable.Routes.IgnoreRoute("{resource}.axd/{*pathInfo}")
        ' Every segment has a default, so "/" runs Home's Index and "/Manage" runs Manage's Index
        ' with no id.
        RouteTable.Routes.MapRoute("Default", "{controller}/{action}/{id}", New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional})
    End Sub
End Class
