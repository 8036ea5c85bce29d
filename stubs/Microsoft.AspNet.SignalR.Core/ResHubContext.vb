' Stand-in for the SignalR 2 server (Microsoft.AspNet.SignalR.Core), which no registry serves here:
' the connection manager a program asks for a hub's context, so that it can call the hub's clients
' from outside the hub, and the clients a hub method reaches. A call on a client, a group or all
' (late-bound, or through a proxy of the hub's client interface) becomes a message that the target
' connections receive on their next poll.
Imports System.Dynamic
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

Namespace Microsoft.AspNet.SignalR

    Public Interface IHubConnectionContext(Of T)
        ReadOnly Property All As T
        Function Client(connectionId As String) As T
        Function Group(groupName As String, ParamArray excludeConnectionIds As String()) As T
        Function Groups(groupNames As IList(Of String), ParamArray excludeConnectionIds As String()) As T
    End Interface

    Public Interface IHubContext(Of T)
        ReadOnly Property Clients As IHubConnectionContext(Of T)
        ReadOnly Property Groups As IGroupManager
    End Interface

    ''' <summary>A hub's context whose clients are called late-bound.</summary>
    Public Interface IHubContext
        ReadOnly Property Clients As IHubConnectionContext(Of Object)
        ReadOnly Property Groups As IGroupManager
    End Interface

    Public Interface IConnectionManager
        Function GetHubContext(Of THub, TClient As Class)() As IHubContext(Of TClient)
        Function GetHubContext(Of THub)() As IHubContext
    End Interface

    Partial Public NotInheritable Class GlobalHost

        Private Shared ReadOnly _ConnectionManager As New ConnectionManager

        Public Shared ReadOnly Property ConnectionManager As IConnectionManager
            Get
                Return _ConnectionManager
            End Get
        End Property

    End Class

    Friend Class ConnectionManager
        Implements IConnectionManager

        Public Function GetHubContext(Of THub, TClient As Class)() As IHubContext(Of TClient) Implements IConnectionManager.GetHubContext
            Return New HubContext(Of TClient)(HubServer.HubNameOf(GetType(THub)))
        End Function

        Public Function GetHubContext(Of THub)() As IHubContext Implements IConnectionManager.GetHubContext
            Return New HubContext(Of Object)(HubServer.HubNameOf(GetType(THub)))
        End Function

    End Class

    Friend Class HubContext(Of T As Class)
        Implements IHubContext(Of T), IHubContext

        Private ReadOnly _Clients As HubConnectionContext(Of T)
        Private ReadOnly _Groups As GroupManager

        Public Sub New(hubName As String)
            _Clients = New HubConnectionContext(Of T)(hubName)
            _Groups = New GroupManager(hubName)
        End Sub

        Public ReadOnly Property Clients As IHubConnectionContext(Of T) Implements IHubContext(Of T).Clients
            Get
                Return _Clients
            End Get
        End Property

        Private ReadOnly Property LateBoundClients As IHubConnectionContext(Of Object) Implements IHubContext.Clients
            Get
                Return TryCast(_Clients, IHubConnectionContext(Of Object))
            End Get
        End Property

        Public ReadOnly Property Groups As IGroupManager Implements IHubContext(Of T).Groups, IHubContext.Groups
            Get
                Return _Groups
            End Get
        End Property

    End Class

    ''' <summary>The connections of one hub that a call reaches; each member answers a client proxy for them.</summary>
    Friend Class HubConnectionContext(Of T As Class)
        Implements IHubConnectionContext(Of T)

        Protected ReadOnly HubName As String

        Public Sub New(hubName As String)
            Me.HubName = hubName
        End Sub

        ''' <summary>A proxy whose calls go to the connections that targets answers when the call is made.</summary>
        Protected Function Proxy(targets As Func(Of IEnumerable(Of String))) As T
            Dim send As Action(Of String, Object()) = Sub(method, args) HubServer.SendToClients(HubName, targets(), method, args)
            If GetType(T) Is GetType(Object) Then Return DirectCast(CObj(New LateBoundClientProxy(send)), T)
            If GetType(T).IsInterface Then Return DirectCast(New TypedClientProxy(GetType(T), send).GetTransparentProxy(), T)
            Return Nothing
        End Function

        Protected Function Except(ids As IEnumerable(Of String), excluded As ICollection(Of String)) As IEnumerable(Of String)
            Return ids.Where(Function(id) excluded Is Nothing OrElse Not excluded.Contains(id))
        End Function

        Public ReadOnly Property All As T Implements IHubConnectionContext(Of T).All
            Get
                Return Proxy(Function() HubServer.ConnectionsOf(HubName))
            End Get
        End Property

        Public Function Client(connectionId As String) As T Implements IHubConnectionContext(Of T).Client
            Return Proxy(Function() {connectionId})
        End Function

        Public Function Group(groupName As String, ParamArray excludeConnectionIds As String()) As T Implements IHubConnectionContext(Of T).Group
            Return Proxy(Function() Except(HubServer.MembersOf(HubName, groupName), excludeConnectionIds))
        End Function

        Public Function Groups(groupNames As IList(Of String), ParamArray excludeConnectionIds As String()) As T Implements IHubConnectionContext(Of T).Groups
            Return Proxy(Function() Except(groupNames.SelectMany(Function(g) HubServer.MembersOf(HubName, g)).Distinct(), excludeConnectionIds))
        End Function

    End Class

    ''' <summary>The clients a hub method reaches, seen from its caller.</summary>
    Friend Class HubCallerClients(Of T As Class)
        Inherits HubConnectionContext(Of T)
        Implements Hubs.IHubCallerConnectionContext(Of T)

        Private ReadOnly _Hub As Hub

        Public Sub New(hub As Hub)
            MyBase.New(HubServer.HubNameOf(hub.GetType()))
            _Hub = hub
        End Sub

        Public ReadOnly Property Caller As T Implements Hubs.IHubCallerConnectionContext(Of T).Caller
            Get
                Return Proxy(Function() {_Hub.Context.ConnectionId})
            End Get
        End Property

        Public ReadOnly Property Others As T Implements Hubs.IHubCallerConnectionContext(Of T).Others
            Get
                Return Proxy(Function() Except(HubServer.ConnectionsOf(HubName), {_Hub.Context.ConnectionId}))
            End Get
        End Property

        Public ReadOnly Property CallerState As Object Implements Hubs.IHubCallerConnectionContext(Of T).CallerState
            Get
                Return _Hub.CallerState
            End Get
        End Property

    End Class

    ''' <summary>A client proxy called late-bound: each method called on it is sent to its connections.</summary>
    Friend Class LateBoundClientProxy
        Inherits DynamicObject

        Private ReadOnly _Send As Action(Of String, Object())

        Public Sub New(send As Action(Of String, Object()))
            _Send = send
        End Sub

        Public Overrides Function TryInvokeMember(binder As InvokeMemberBinder, args() As Object, ByRef result As Object) As Boolean
            _Send(binder.Name, args)
            result = Task.CompletedTask
            Return True
        End Function

    End Class

    ''' <summary>A client proxy of the hub's client interface: each method called on it is sent to its connections.</summary>
    Friend Class TypedClientProxy
        Inherits RealProxy

        Private ReadOnly _Send As Action(Of String, Object())

        Public Sub New(clientType As Type, send As Action(Of String, Object()))
            MyBase.New(clientType)
            _Send = send
        End Sub

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            Dim callMessage = DirectCast(msg, IMethodCallMessage)
            Dim method = DirectCast(callMessage.MethodBase, System.Reflection.MethodInfo)
            _Send(method.Name, callMessage.Args)
            Dim result As Object = Nothing
            If GetType(Task).IsAssignableFrom(method.ReturnType) Then
                result = Task.CompletedTask
            ElseIf method.ReturnType.IsValueType AndAlso method.ReturnType IsNot GetType(Void) Then
                result = Activator.CreateInstance(method.ReturnType)
            End If
            Return New ReturnMessage(result, Nothing, 0, callMessage.LogicalCallContext, callMessage)
        End Function

    End Class

    ''' <summary>A connection's caller state: members read and set late-bound (one never set reads Nothing); after a call that set one, the state goes back with the call's result.</summary>
    Friend Class CallerState
        Inherits DynamicObject

        Public ReadOnly Property Values As New Concurrent.ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Property Changed As Boolean

        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
            If Not Values.TryGetValue(binder.Name, result) Then result = Nothing
            Return True
        End Function

        Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
            Values(binder.Name) = value
            Changed = True
            Return True
        End Function

    End Class

End Namespace
