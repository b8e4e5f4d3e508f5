' Sets up Web API routing and removes XML as a negotiated response format.
Imports System.Net.Http.Formatting
Imports System.Web.Http

Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)
        ' With no XML media types, negotiation picks another formatter, such as JSON.
        config.Formatters.XmlFormatter.SupportedMediaTypes.Clear()

        ' Web API routes
        config.MapHttpAttributeRoutes()

        ' For example, api/x/list/7 binds timespan to 7 and leaves sort and token unset.
        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="api/{controller}/{action}/{timespan}/{sort}/{token}",
            defaults:=New With {.timespan = RouteParameter.Optional, .sort = RouteParameter.Optional, .token = RouteParameter.Optional}
            )


    End Sub
End Module
