' Holds four public nullable timestamps for last replication events, each Nothing until a caller
' assigns it.
Namespace Connections.Api
Public Class LastReplicationDatesResult

    Public LastReplicationConnectionUtc As DateTime?
    Public LastMediaReplicationUtc As DateTime?
    Public LastScheduleReplicationUtc As DateTime?
    Public LastScheduledLogReplicationUtc As DateTime?

End Class

End Namespace
