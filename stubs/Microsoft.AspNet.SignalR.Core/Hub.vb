' Stand-in for the SignalR 2 server (Microsoft.AspNet.SignalR.Core), which no registry serves here:
' the hub base classes a program's hubs inherit (part 003's OcpStationManager, part 001's and 005's
' hubs). The server (HubServer.vb) makes a hub for each call with its caller context, clients and
' groups; a hub made directly (as tests do) reaches the same connections and groups.
Namespace Microsoft.AspNet.SignalR.Hubs

    ''' <summary>Who called a hub method.</summary>
    Partial Public Class HubCallerContext
        Public Overridable ReadOnly Property ConnectionId As String
        Public Sub New(connectionId As String)
            Me.ConnectionId = connectionId
        End Sub
    End Class

    ''' <summary>The name clients call the hub by (its class name otherwise).</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class HubNameAttribute
        Inherits Attribute

        Public ReadOnly Property HubName As String

        Public Sub New(hubName As String)
            Me.HubName = hubName
        End Sub

    End Class

    ''' <summary>The clients a hub method reaches: its caller, the others, all, one connection, groups.</summary>
    Public Interface IHubCallerConnectionContext(Of T)
        Inherits IHubConnectionContext(Of T)
        ReadOnly Property Caller As T
        ''' <summary>The caller's state (late-bound members), sent back with the call's result.</summary>
        ReadOnly Property CallerState As Object
        ReadOnly Property Others As T
    End Interface

End Namespace

Namespace Microsoft.AspNet.SignalR

    Public Interface IGroupManager
        Function Add(connectionId As String, groupName As String) As Task
        Function Remove(connectionId As String, groupName As String) As Task
    End Interface

    ''' <summary>The groups of one hub: membership is kept by the server, so messages to a group reach its connections.</summary>
    Public Class GroupManager
        Implements IGroupManager

        Private ReadOnly _HubName As String

        Public Sub New(hubName As String)
            _HubName = hubName
        End Sub

        Public Function Add(connectionId As String, groupName As String) As Task Implements IGroupManager.Add
            HubServer.Groups.GetOrAdd(HubServer.GroupKey(_HubName, groupName), Function(name) New Concurrent.ConcurrentDictionary(Of String, Boolean))(connectionId) = True
            Return Task.CompletedTask
        End Function

        Public Function Remove(connectionId As String, groupName As String) As Task Implements IGroupManager.Remove
            Dim group As Concurrent.ConcurrentDictionary(Of String, Boolean) = Nothing
            Dim removed As Boolean
            If HubServer.Groups.TryGetValue(HubServer.GroupKey(_HubName, groupName), group) Then group.TryRemove(connectionId, removed)
            Return Task.CompletedTask
        End Function

    End Class

    Public MustInherit Class Hub
        Implements IDisposable

        Private _Groups As IGroupManager
        Private _Clients As Hubs.IHubCallerConnectionContext(Of Object)

        Public Property Context As Hubs.HubCallerContext = New Hubs.HubCallerContext("")

        ''' <summary>The caller's state: kept for its connection, and carried with each call made over the wire.</summary>
        Friend ReadOnly Property CallerState As CallerState
            Get
                Return HubServer.CallerStates.GetOrAdd(If(Context?.ConnectionId, ""), Function(id) New CallerState)
            End Get
        End Property

        Public Property Groups As IGroupManager
            Get
                If _Groups Is Nothing Then _Groups = New GroupManager(HubServer.HubNameOf(Me.GetType()))
                Return _Groups
            End Get
            Set(value As IGroupManager)
                _Groups = value
            End Set
        End Property

        Public Property Clients As Hubs.IHubCallerConnectionContext(Of Object)
            Get
                If _Clients Is Nothing Then _Clients = New HubCallerClients(Of Object)(Me)
                Return _Clients
            End Get
            Set(value As Hubs.IHubCallerConnectionContext(Of Object))
                _Clients = value
            End Set
        End Property

        Public Overridable Function OnConnected() As Task
            Return Task.CompletedTask
        End Function

        Public Overridable Function OnDisconnected(stopCalled As Boolean) As Task
            Return Task.CompletedTask
        End Function

        Public Overridable Function OnReconnected() As Task
            Return Task.CompletedTask
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>A hub whose clients are called through T.</summary>
    Public MustInherit Class Hub(Of T As Class)
        Inherits Hub

        Private _TypedClients As Hubs.IHubCallerConnectionContext(Of T)

        Public Shadows Property Clients As Hubs.IHubCallerConnectionContext(Of T)
            Get
                If _TypedClients Is Nothing Then _TypedClients = New HubCallerClients(Of T)(Me)
                Return _TypedClients
            End Get
            Set(value As Hubs.IHubCallerConnectionContext(Of T))
                _TypedClients = value
            End Set
        End Property

    End Class

End Namespace
