Imports System
Imports System.Collections.Generic
Imports System.Web.Http

Namespace eTollETCapiService
Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)
        ' Web API configuration and services
        GlobalConfiguration.Configuration.Formatters.XmlFormatter.UseXmlSerializer = True
        ' Removing the JSON formatter makes XML the only response format, and UseXmlSerializer
        ' makes that formatter use XmlSerializer rather than DataContractSerializer.
        GlobalConfiguration.Configuration.Formatters.Remove(GlobalConfiguration.Configuration.Formatters.JsonFormatter)

        ' Web API routes
        config.MapHttpAttributeRoutes()

        ' This conventional route applies only to requests that match no attribute route, because
        ' MapHttpAttributeRoutes has already registered etcController's routes.
        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="api/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )
    End Sub
End Module
End Namespace
