Imports System.Web.Http
Imports Owin
Imports Swashbuckle.Application
Imports Microsoft.AspNet.SignalR
Imports System.Net.Http
Imports Microsoft.AspNet.SignalR.Hubs
Imports Microsoft.AspNet.SignalR.Infrastructure
Imports GaldeLio.Common6
Imports Newtonsoft.Json

Namespace Connections


    Class StartupWebApp

        Public Sub Configuration(app As IAppBuilder)
            ' Configure Web API for self-host.

            Dim jsonSerializer = CType(GlobalHost.DependencyResolver.GetService(GetType(JsonSerializer)), JsonSerializer)
            jsonSerializer.TypeNameHandling = TypeNameHandling.Auto

            GlobalHost.DependencyResolver.Register(GetType(JsonSerializer), Function() jsonSerializer)


            Dim config As HttpConfiguration = New HttpConfiguration()
            config.Routes.MapHttpRoute(name:="BrMyriadPlayoutManagementService6Api",
                                       routeTemplate:="api/{controller}/{Action}")


            ' See http://swagger.readthedocs.io/en/latest/Getting-started-with-swagger-in-web-api-projects/#creating-a-web-api-with-REST-documentation
            config.EnableSwagger(Sub(c)
                                     c.SingleApiVersion("v6", "Myriad Playout Management Service v6 by GaldeLio")
                                     c.RootUrl(Function(req) req.RequestUri.GetLeftPart(System.UriPartial.Authority) + req.GetRequestContext.VirtualPathRoot.TrimEnd("/"c))
                                     ' Swagger 2.0 uses a standard header auth scheme for APIs
                                     c.ApiKey("X-API-Key").Description("API Key for accessing secure APIs").Name("X-API-Key").In("header")
                                     c.PrettyPrint() ' Don't minify JSON on the wire (makes debugging the output easier)
                                     c.DescribeAllEnumsAsStrings()
                                     Dim xmlFile = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                                                          $"{System.Reflection.Assembly.GetExecutingAssembly.GetName.Name}.XML")
                                     c.IncludeXmlComments(xmlFile)
                                 End Sub).EnableSwaggerUi(Sub(c)
                                                              c.DisableValidator()
                                                              c.EnableApiKeySupport("X-API-Key", "header")
                                                          End Sub)

            app.UseCors(Microsoft.Owin.Cors.CorsOptions.AllowAll)

            app.UseWebApi(config)

            app.MapSignalR("", New HubConfiguration())
            GlobalHost.Configuration.MaxIncomingWebSocketMessageSize = Nothing
        End Sub
    End Class

End Namespace
