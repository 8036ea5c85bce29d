' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the base
' of its hub clients (connection state and the events that tell of it, as part 005 handles them; the
' server address part 001 reads), in the namespace part 001 names it by. Plain data: no hub is reached
' from here.
Imports GaldeLio.MyriadCore6.Connections.Responses

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Partial Public Class RemoteClientConnectionBase

        ''' <summary>The address of the server this client connects to.</summary>
        Public Property ServerAddress As String = ""

        Public Enum ConnectionStateExceptionStateEnum
            ConnectionFailed
            ConnectionFailureTryingAgain
        End Enum

        Public Class ConnectionStateExceptionEventArgs
            Inherits EventArgs
            Public Property State As ConnectionStateExceptionStateEnum
            Public Property Ex As Exception
        End Class

        Public Class StateChangeEventArgs
            Inherits EventArgs
            Public Property ConnectionState As ConnectionStateEnum
        End Class

        Public ReadOnly Property ConnectionState As ConnectionStateEnum = ConnectionStateEnum.Closed

        Public Overridable Function DisconnectAsync() As Task
            _ConnectionState = ConnectionStateEnum.Closed
            Return Task.CompletedTask
        End Function

    End Class

End Namespace
