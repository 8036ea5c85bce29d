Imports System.Net.Http
Imports System.Reflection
Imports System.Web.Http
Imports System.Web.Http.Dispatcher
Imports Owin

''' <summary>A part's Web API, configured by the part's own StartupWebApp and served in memory by Web API's HttpServer.</summary>
Public Module InMemoryApi

    ''' <summary>Runs the Configuration of the part's StartupWebApp and answers its Web API server.</summary>
    Public Function Create(partAssembly As Assembly, startupTypeName As String) As HttpMessageInvoker
        Dim startupType = partAssembly.GetType(startupTypeName, True)
        Dim builder As New CapturingAppBuilder
        builder.Properties(Microsoft.Owin.Hosting.WebApp.StartupAssemblyKey) = partAssembly
        startupType.GetMethod("Configuration").Invoke(Activator.CreateInstance(startupType, nonPublic:=True), {builder})
        ' The controllers are looked for in the part's own assembly only: the assemblies it references
        ' hold WPF window helpers, whose types cannot load here.
        DirectCast(builder.Server, HttpServer).Configuration.Services.Replace(GetType(IAssembliesResolver), New PartAssemblyResolver(partAssembly))
        Return New HttpMessageInvoker(builder.Server, True)
    End Function

    ''' <summary>An OWIN builder that keeps the Web API server the part's StartupWebApp puts into its pipeline.</summary>
    Private Class CapturingAppBuilder
        Implements IAppBuilder

        Public ReadOnly Property Properties As IDictionary(Of String, Object) = New Dictionary(Of String, Object) Implements IAppBuilder.Properties
        Public Property Server As HttpMessageHandler

        Public Function Use(middleware As Object, ParamArray args() As Object) As IAppBuilder Implements IAppBuilder.Use
            If Server Is Nothing AndAlso TypeOf middleware Is HttpMessageHandler Then Server = DirectCast(middleware, HttpMessageHandler)
            Return Me
        End Function

    End Class

    Private Class PartAssemblyResolver
        Implements IAssembliesResolver

        Private ReadOnly _Assembly As Assembly

        Public Sub New(partAssembly As Assembly)
            _Assembly = partAssembly
        End Sub

        Public Function GetAssemblies() As ICollection(Of Assembly) Implements IAssembliesResolver.GetAssemblies
            Return {_Assembly}
        End Function

    End Class

End Module
