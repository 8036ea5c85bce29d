' Stand-in for the SignalR 2 server (Microsoft.AspNet.SignalR.Core), which no registry serves here:
' the hub configuration and MapSignalR, which accept their configuration. No hub is served.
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
            Return builder
        End Function

    End Module

End Namespace
