' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the base of
' its hub clients (connection state and the events that tell of it), as part 005 handles them.
' Plain data: no hub is reached from here.
Imports GaldeLio.MyriadCore6.Connections.Responses

Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Class RemoteClientConnectionBase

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
