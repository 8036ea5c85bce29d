' Stand-in for the SignalR 2 server (Microsoft.AspNet.SignalR.Core), which no registry serves here:
' the hub configuration and MapSignalR, which puts the hub server (HubServer.vb) into the OWIN
' replacement's pipeline under the path given ("" serves the protocol's requests under any path).
Namespace Microsoft.AspNet.SignalR

    Public Class HubConfiguration

        Public Property EnableDetailedErrors As Boolean
        Public Property EnableJavaScriptProxies As Boolean = True
        Public Property EnableJSONP As Boolean
        Public Property Resolver As IDependencyResolver = GlobalHost.DependencyResolver

    End Class

End Namespace

Namespace Owin

    Public Module OwinExtensions

        <Runtime.CompilerServices.Extension>
        Public Function MapSignalR(builder As IAppBuilder, path As String, configuration As Microsoft.AspNet.SignalR.HubConfiguration) As IAppBuilder
            builder.Properties("signalr.Path") = path
            builder.Properties("signalr.Configuration") = configuration
            Microsoft.AspNet.SignalR.HubServer.Configuration = configuration
            Return builder.Use(New Microsoft.AspNet.SignalR.HubRequestHandler(path))
        End Function

    End Module

End Namespace
