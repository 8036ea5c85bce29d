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


    ''' <summary>
    ''' Configuration is the OWIN startup entry point. It first sets up the shared JSON serializer
    ''' used by SignalR, then Web API with Swagger, then CORS, and finally SignalR at the root path.
    ''' </summary>
    Class StartupWebApp

        Public Sub Configuration(app As IAppBuilder)
            ' Configure Web API for self-host.

            Dim jsonSerializer = CType(GlobalHost.DependencyResolver.GetService(GetType(JsonSerializer)), JsonSerializer)
            ' With Auto, Json.NET writes and reads "$type" names whenever an object's runtime type
            ' differs from its declared type. The binder on the next line decides which named
            ' types may be created.
            jsonSerializer.TypeNameHandling = TypeNameHandling.Auto
            jsonSerializer.SerializationBinder = New LibraryTypesBinder()

            ' Registering a factory that returns this configured instance makes SignalR resolve
            ' the same serializer instead of building a default one.
            GlobalHost.DependencyResolver.Register(GetType(JsonSerializer), Function() jsonSerializer)


            Dim config As HttpConfiguration = New HttpConfiguration()
            ' The action name comes from the URL, so ApplicationController.GetStatus is reached at
            ' api/Application/GetStatus.
            config.Routes.MapHttpRoute(name:="BrMyriadPlayoutManagementService6Api",
                                       routeTemplate:="api/{controller}/{Action}")


            ' See http://swagger.readthedocs.io/en/latest/Getting-started-with-swagger-in-web-api-projects/#creating-a-web-api-with-REST-documentation
            config.EnableSwagger(Sub(c)
                                     c.SingleApiVersion("v6", "Myriad Playout Management Service v6 by GaldeLio")
                                     ' The root is the scheme, host and port plus the virtual root
                                     ' with its trailing slash removed. A root of "/" becomes
                                     ' empty, so generated paths do not start with a double slash.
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
                                                              ' The UI sends the key the user enters in the
                                                              ' X-API-Key header, matching the ApiKey scheme
                                                              ' declared above.
                                                              c.EnableApiKeySupport("X-API-Key", "header")
                                                          End Sub)

            ' CORS is added before Web API and SignalR, so its headers apply to both.
            app.UseCors(Microsoft.Owin.Cors.CorsOptions.AllowAll)

            app.UseWebApi(config)

            app.MapSignalR("", New HubConfiguration())
            ' Setting Nothing removes SignalR's size limit on incoming WebSocket messages, so
            ' large messages are not rejected for size.
            GlobalHost.Configuration.MaxIncomingWebSocketMessageSize = Nothing
        End Sub

        ''' <summary>
        ''' Binds the type names that messages carry only to the program's own types, its libraries'
        ''' types and the strings, values and generic collections that hold them; any other type is refused.
        ''' </summary>
        Private Class LibraryTypesBinder
            Inherits Newtonsoft.Json.Serialization.DefaultSerializationBinder

            ''' <summary>
            ''' Runs for each "$type" name found in incoming JSON. A refused type throws
            ''' JsonSerializationException, and that message fails to deserialize.
            ''' </summary>
            Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
                Dim boundType As Type = MyBase.BindToType(assemblyName, typeName)
                If Not IsPermitted(boundType) Then Throw New JsonSerializationException($"Type {typeName} is not permitted.")
                Return boundType
            End Function

            ''' <summary>
            ''' Arrays are judged by their element type, and a generic type first needs every type
            ''' argument permitted. For example, Dictionary(Of String, Integer) passes: String is
            ''' allowed, Int32 is a framework value type, and Dictionary itself is in
            ''' System.Collections.Generic. Dictionary(Of String, FileInfo) fails at FileInfo, and
            ''' Integer() passes through Int32.
            ''' </summary>
            Private Shared Function IsPermitted(type As Type) As Boolean
                If type.IsArray Then Return IsPermitted(type.GetElementType())
                If type.IsGenericType AndAlso Not type.GetGenericArguments().All(AddressOf IsPermitted) Then Return False
                Return type.Assembly Is GetType(StartupWebApp).Assembly OrElse type.Assembly.GetName().Name.StartsWith("GaldeLio.", StringComparison.Ordinal) OrElse
                    type Is GetType(String) OrElse (type.IsValueType AndAlso type.Assembly Is GetType(Object).Assembly) OrElse
                    (type.IsGenericType AndAlso type.Namespace = "System.Collections.Generic")
            End Function
        End Class
    End Class

End Namespace
