' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the state of
' a connection to a remote media engine, as application status reports it. Plain data.
Namespace GaldeLio.MyriadCore6.Connections.Responses

    Public Enum ConnectionStateEnum
        Closed
        Connecting
        Open
        Retrying
        Faulted
    End Enum

End Namespace
