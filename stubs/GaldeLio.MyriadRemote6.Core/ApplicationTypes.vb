' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' kinds of application a connection talks to, a connection's state, and the remote edit server's
' session record. Plain data.
Namespace GaldeLio.MyriadRemote6.Core

    Public Enum ApplicationTypeEnum
        Playout
        PlayoutDaemon
        RES
        ManagementService
    End Enum

    Public Enum ConnectionStatusEnum
        Off
        OK
        Standby
        Failed
    End Enum

    ''' <summary>One session of the remote edit server, as its Session/GetSessions call lists it.</summary>
    Partial Public Class SessionInformation
    End Class

End Namespace
