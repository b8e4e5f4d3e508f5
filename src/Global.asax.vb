''' <summary>
''' The ASP.NET application: registers the Web API configuration at start.
''' </summary>
Public Class WebApiApplication
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start()
        System.Web.Http.GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)
    End Sub
End Class
