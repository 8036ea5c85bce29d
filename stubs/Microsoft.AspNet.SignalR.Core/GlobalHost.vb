' Stand-in for the SignalR 2 server (Microsoft.AspNet.SignalR.Core), which no registry serves here:
' the global host's dependency resolver and configuration, which Startup classes set up. It keeps
' what is registered and gives it back; no hub is served.
Imports Newtonsoft.Json

Namespace Microsoft.AspNet.SignalR

    Partial Public NotInheritable Class GlobalHost

        Private Shared ReadOnly _DependencyResolver As New DefaultDependencyResolver

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DependencyResolver As IDependencyResolver
            Get
                Return _DependencyResolver
            End Get
        End Property

        Public Shared ReadOnly Property Configuration As Configuration.IConfigurationManager
            Get
                Return DirectCast(_DependencyResolver.GetService(GetType(Configuration.IConfigurationManager)), Configuration.IConfigurationManager)
            End Get
        End Property

    End Class

    Public Interface IDependencyResolver
        Inherits IDisposable

        Function GetService(serviceType As Type) As Object
        Function GetServices(serviceType As Type) As IEnumerable(Of Object)
        Sub Register(serviceType As Type, activator As Func(Of Object))
        Sub Register(serviceType As Type, activators As IEnumerable(Of Func(Of Object)))

    End Interface

    ''' <summary>Keeps the factories registered for each type; the last registration wins. It starts with SignalR's own JSON serializer and configuration.</summary>
    Public Class DefaultDependencyResolver
        Implements IDependencyResolver

        Private ReadOnly _Lock As New Object
        Private ReadOnly _Resolvers As New Dictionary(Of Type, List(Of Func(Of Object)))

        ''' <summary>
        ''' SignalR's own resolver also registers its message bus, transports, hub manager and the
        ''' other services its server needs. This one registers only a JSON serializer and a
        ''' configuration manager, so GetService for any other SignalR service gives Nothing here.
        ''' </summary>
        Public Sub New()
            Dim serializer As JsonSerializer = JsonSerializer.Create(New JsonSerializerSettings())
            Register(GetType(JsonSerializer), Function() serializer)
            Dim configurationManager As New Configuration.DefaultConfigurationManager
            Register(GetType(Configuration.IConfigurationManager), Function() configurationManager)
        End Sub

        Public Overridable Function GetService(serviceType As Type) As Object Implements IDependencyResolver.GetService
            SyncLock _Lock
                Dim activators As List(Of Func(Of Object)) = Nothing
                If _Resolvers.TryGetValue(serviceType, activators) AndAlso activators.Count > 0 Then
                    Return activators(activators.Count - 1)()
                End If
            End SyncLock
            Return Nothing
        End Function

        Public Overridable Function GetServices(serviceType As Type) As IEnumerable(Of Object) Implements IDependencyResolver.GetServices
            SyncLock _Lock
                Dim activators As List(Of Func(Of Object)) = Nothing
                If _Resolvers.TryGetValue(serviceType, activators) Then
                    Return activators.Select(Function(a) a()).ToList()
                End If
            End SyncLock
            Return Nothing
        End Function

        Public Overridable Sub Register(serviceType As Type, activator As Func(Of Object)) Implements IDependencyResolver.Register
            SyncLock _Lock
                _Resolvers(serviceType) = New List(Of Func(Of Object)) From {activator}
            End SyncLock
        End Sub

        Public Overridable Sub Register(serviceType As Type, activators As IEnumerable(Of Func(Of Object))) Implements IDependencyResolver.Register
            SyncLock _Lock
                _Resolvers(serviceType) = activators.ToList()
            End SyncLock
        End Sub

        ''' <summary>
        ''' SignalR's resolver disposes the disposable services it created when it is disposed; this
        ''' stub's Dispose does nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace

Namespace Microsoft.AspNet.SignalR.Configuration

    Public Interface IConfigurationManager

        Property ConnectionTimeout As TimeSpan
        Property DisconnectTimeout As TimeSpan
        Property KeepAlive As TimeSpan?
        Property DefaultMessageBufferSize As Integer
        Property MaxIncomingWebSocketMessageSize As Integer?

    End Interface

    Public Class DefaultConfigurationManager
        Implements IConfigurationManager

        Public Property ConnectionTimeout As TimeSpan = TimeSpan.FromSeconds(110) Implements IConfigurationManager.ConnectionTimeout
        ''' <summary>
        ''' In SignalR, setting this rejects values under six seconds and resets KeepAlive to a
        ''' third of it. This stub keeps whatever is set, with no check, and leaves KeepAlive alone.
        ''' </summary>
        Public Property DisconnectTimeout As TimeSpan = TimeSpan.FromSeconds(30) Implements IConfigurationManager.DisconnectTimeout
        Public Property KeepAlive As TimeSpan? = TimeSpan.FromSeconds(10) Implements IConfigurationManager.KeepAlive
        Public Property DefaultMessageBufferSize As Integer = 1000 Implements IConfigurationManager.DefaultMessageBufferSize
        Public Property MaxIncomingWebSocketMessageSize As Integer? = 64 * 1024 Implements IConfigurationManager.MaxIncomingWebSocketMessageSize

    End Class

End Namespace
