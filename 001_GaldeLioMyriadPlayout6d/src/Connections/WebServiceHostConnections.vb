' The web service host's record of its hub connections, which the hub PlayoutManager calls by these
' names and no file of this part declares: connections of the Anywhere applets and views are kept
' while they are connected, and forgotten when they disconnect.
Namespace Connections

    Partial Public Class WebServiceHost

        ''' <summary>The hub connections of Anywhere applets and views.</summary>
        Public ReadOnly Property AnywhereConnections As New Concurrent.ConcurrentDictionary(Of String, Date)

        Public Sub AddAnywhereConnection(connectionId As String)
            If Not String.IsNullOrEmpty(connectionId) Then AnywhereConnections(connectionId) = Date.UtcNow
        End Sub

        Public Sub RemoveConnection(connectionId As String)
            Dim connected As Date
            If Not String.IsNullOrEmpty(connectionId) Then AnywhereConnections.TryRemove(connectionId, connected)
        End Sub

    End Class

End Namespace
