' Stand-in for Microsoft.AspNet.WebApi.Owin (no registry serves it here, because Owin is not served):
' UseWebApi puts Web API's own HttpServer into the pipeline, so the controllers answer the requests
' that the self-host receives.
Imports System.Reflection
Imports System.Web.Http
Imports System.Web.Http.Dispatcher

Namespace Owin

    Public Module WebApiAppBuilderExtensions

        <Runtime.CompilerServices.Extension>
        Public Function UseWebApi(builder As IAppBuilder, configuration As HttpConfiguration) As IAppBuilder
            If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))
            Dim startupAssembly = TryCast(If(builder.Properties.ContainsKey(Microsoft.Owin.Hosting.WebApp.StartupAssemblyKey), builder.Properties(Microsoft.Owin.Hosting.WebApp.StartupAssemblyKey), Nothing), Assembly)
            ' A self-hosted program finds its controllers among its own assemblies. Where several
            ' programs' assemblies share one process (a test run), the controllers come from the
            ' Startup class's assembly and the assemblies it references.
            If startupAssembly IsNot Nothing AndAlso TypeOf configuration.Services.GetAssembliesResolver() Is DefaultAssembliesResolver Then
                configuration.Services.Replace(GetType(IAssembliesResolver), New StartupAssembliesResolver(startupAssembly))
            End If
            ' Web API looks at every public type of those assemblies for controllers. Where a type
            ' cannot load here (a field of a WPF type: Mono has no WPF), it is no controller.
            If configuration.Services.GetHttpControllerTypeResolver().GetType() Is GetType(DefaultHttpControllerTypeResolver) Then
                configuration.Services.Replace(GetType(IHttpControllerTypeResolver), New DefaultHttpControllerTypeResolver(AddressOf IsControllerType))
            End If
            Return builder.Use(New HttpServer(configuration))
        End Function

        ''' <summary>Web API's own test for a controller type (a public, concrete IHttpController class named ...Controller), False for a type that cannot load.</summary>
        Private Function IsControllerType(t As Type) As Boolean
            Try
                Return t IsNot Nothing AndAlso t.IsClass AndAlso t.IsVisible AndAlso Not t.IsAbstract AndAlso
                    GetType(Controllers.IHttpController).IsAssignableFrom(t) AndAlso
                    t.Name.Length > "Controller".Length AndAlso t.Name.EndsWith("Controller", StringComparison.OrdinalIgnoreCase)
            Catch ex As Exception When TypeOf ex Is TypeLoadException OrElse TypeOf ex Is IO.FileNotFoundException OrElse TypeOf ex Is IO.FileLoadException
                Return False
            End Try
        End Function

        <Runtime.CompilerServices.Extension>
        Public Function UseWebApi(builder As IAppBuilder, httpServer As HttpServer) As IAppBuilder
            Return builder.Use(httpServer)
        End Function

        Private Class StartupAssembliesResolver
            Implements IAssembliesResolver

            Private ReadOnly _Startup As Assembly

            Public Sub New(startup As Assembly)
                _Startup = startup
            End Sub

            Public Function GetAssemblies() As ICollection(Of Assembly) Implements IAssembliesResolver.GetAssemblies
                Dim result As New List(Of Assembly) From {_Startup}
                For Each name As AssemblyName In _Startup.GetReferencedAssemblies()
                    Try
                        result.Add(Assembly.Load(name))
                    Catch ex As Exception
                        ' An assembly that cannot load holds no controller this program can use.
                    End Try
                Next
                Return result
            End Function
        End Class

    End Module

End Namespace
