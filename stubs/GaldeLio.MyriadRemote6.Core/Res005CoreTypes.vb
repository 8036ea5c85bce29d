' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' result and parameter types the remote edit hub's core contracts carry (staged files, storage,
' current time, log display hours). Plain data.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr

        ''' <summary>A file waiting in the staging folder.</summary>
        Class StagedFileInfo
            Public Property Filename As String = ""
            Public Property Size As ULong
        End Class

        ''' <summary>The storage the server's folders have.</summary>
        Class StorageResults
        End Class

        ''' <summary>The server's time now.</summary>
        Class CurrentTimeResult
            Inherits ResultBase
        End Class

    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface ILogSr

        ''' <summary>Which hours of a station's log to read for display.</summary>
        Class ReadLogDisplayItemsForHoursParams
        End Class

    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Partial Public Interface IPlayoutManager

        ''' <summary>The playout program's time now and when it was asked.</summary>
        Class CurrentTimeResult
            Inherits ResultBase
        End Class

    End Interface

End Namespace
