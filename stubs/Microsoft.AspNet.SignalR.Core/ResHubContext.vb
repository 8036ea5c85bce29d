' Stand-in for the SignalR 2 server (Microsoft.AspNet.SignalR.Core), which no registry serves here:
' the connection manager a program asks for a hub's context, so that it can call the hub's clients
' from outside the hub. No hub is served here, so a context has no clients: each call on a client,
' a group or all goes to a proxy that does nothing.
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

Namespace Microsoft.AspNet.SignalR

    Public Interface IHubConnectionContext(Of T)
        ReadOnly Property All As T
        Function Client(connectionId As String) As T
        Function Group(groupName As String, ParamArray excludeConnectionIds As String()) As T
    End Interface

    Public Interface IHubContext(Of T)
        ReadOnly Property Clients As IHubConnectionContext(Of T)
    End Interface

    Public Interface IConnectionManager
        Function GetHubContext(Of THub, TClient As Class)() As IHubContext(Of TClient)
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
            Return New HubContext(Of TClient)
        End Function

    End Class

    Friend Class HubContext(Of T As Class)
        Implements IHubContext(Of T), IHubConnectionContext(Of T)

        Private ReadOnly _Proxy As T = If(GetType(T).IsInterface, DirectCast(New SilentClientProxy(GetType(T)).GetTransparentProxy(), T), Nothing)

        Public ReadOnly Property Clients As IHubConnectionContext(Of T) Implements IHubContext(Of T).Clients
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property All As T Implements IHubConnectionContext(Of T).All
            Get
                Return _Proxy
            End Get
        End Property

        Public Function Client(connectionId As String) As T Implements IHubConnectionContext(Of T).Client
            Return _Proxy
        End Function

        Public Function Group(groupName As String, ParamArray excludeConnectionIds As String()) As T Implements IHubConnectionContext(Of T).Group
            Return _Proxy
        End Function

    End Class

    ''' <summary>A client proxy with no connection behind it: every call returns its type's default.</summary>
    Public Class SilentClientProxy
        Inherits RealProxy

        Public Sub New(clientType As Type)
            MyBase.New(clientType)
        End Sub

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            Dim callMessage = DirectCast(msg, IMethodCallMessage)
            Dim method = DirectCast(callMessage.MethodBase, System.Reflection.MethodInfo)
            Dim result As Object = Nothing
            If method.ReturnType Is GetType(Task) Then
                result = Task.CompletedTask
            ElseIf method.ReturnType.IsValueType AndAlso method.ReturnType IsNot GetType(Void) Then
                result = Activator.CreateInstance(method.ReturnType)
            End If
            Return New ReturnMessage(result, Nothing, 0, callMessage.LogicalCallContext, callMessage)
        End Function

    End Class

End Namespace
