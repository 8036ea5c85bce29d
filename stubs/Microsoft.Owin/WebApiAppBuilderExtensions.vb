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
            Return builder.Use(New HttpServer(configuration))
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
