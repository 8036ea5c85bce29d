' Stand-in for the SignalR 2 server (Microsoft.AspNet.SignalR.Core), which no registry serves here:
' the hub base classes a program's hubs inherit (part 003's OcpStationManager). No hub is served, so
' a hub is only called directly (as tests do): its caller context names a connection, and the group
' manager keeps which connections joined which groups.
Imports System.Collections.Concurrent

Namespace Microsoft.AspNet.SignalR.Hubs

    ''' <summary>Who called a hub method.</summary>
    Partial Public Class HubCallerContext
        Public Overridable ReadOnly Property ConnectionId As String
        Public Sub New(connectionId As String)
            Me.ConnectionId = connectionId
        End Sub
    End Class

End Namespace

Namespace Microsoft.AspNet.SignalR

    Public Interface IGroupManager
        Function Add(connectionId As String, groupName As String) As Task
        Function Remove(connectionId As String, groupName As String) As Task
    End Interface

    ''' <summary>Keeps group membership in memory.</summary>
    Public Class GroupManager
        Implements IGroupManager

        Public ReadOnly Property Members As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, Boolean))

        Public Function Add(connectionId As String, groupName As String) As Task Implements IGroupManager.Add
            Members.GetOrAdd(groupName, Function(name) New ConcurrentDictionary(Of String, Boolean))(connectionId) = True
            Return Task.CompletedTask
        End Function

        Public Function Remove(connectionId As String, groupName As String) As Task Implements IGroupManager.Remove
            Dim group As ConcurrentDictionary(Of String, Boolean) = Nothing
            Dim removed As Boolean
            If Members.TryGetValue(groupName, group) Then group.TryRemove(connectionId, removed)
            Return Task.CompletedTask
        End Function

    End Class

    Public MustInherit Class Hub
        Implements IDisposable

        Public Property Context As Hubs.HubCallerContext = New Hubs.HubCallerContext("")
        Public Property Groups As IGroupManager = New GroupManager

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
    End Class

End Namespace
