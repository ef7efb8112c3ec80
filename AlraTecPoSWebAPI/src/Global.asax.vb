Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Web.Mvc
Imports System.Web.Routing

''' <summary>
''' Starts the service: the Web API controllers answer their attribute routes, from any origin,
''' and the MVC status page (HomeController) answers the default route.
''' </summary>
Public Class WebApiApplication
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start()
        GlobalConfiguration.Configure(Sub(config)
                                          config.EnableCors(New EnableCorsAttribute("*", "*", "*"))
                                          config.MapHttpAttributeRoutes()
                                      End Sub)
        RouteTable.Routes.MapRoute("Default", "{controller}/{action}/{id}",
                                   New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional})
    End Sub
End Class
