' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' result and parameter types the remote edit hub's core contracts carry (staged files, storage,
' current time, log display hours). Plain data.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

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

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr

        Partial Class StorageResults
            Public Property FreeDataSpace As Long
            Public Property UsedDataSpace As Long
            Public Property TotalDataSpace As Long
            Public Property FreeStagingSpace As Long
            Public Property UsedStagingSpace As Long
            Public Property TotalStagingSpace As Long
            Public Property MaxMediaStorageDuration As TimeSpan?
        End Class

        Partial Class CurrentTimeResult
            Public Property PlayoutRequestTimeUtc As Date?
            Public Property PlayoutTimeUtc As Date?
            Public Property PlayoutTimeLocal As Date?
            Public Property RESTimeUtc As Date
            Public Property RESTimeLocal As Date
        End Class

    End Interface

    ''' <summary>Media conversions the server runs (none run here, so none are known).</summary>
    ''' <summary>The Anywhere tunnel's config.json, as the server writes it.</summary>
    Public Class AnywhereTunnelConfig

        Public Class Config
            Public Property hosted As New HostedSection
            Public Property anywhere As New AnywhereSection
            Public Property res As New ResSection
        End Class

        Public Class HostedSection
            Public Property managementPort As Integer
            Public Property apiKey As String = ""
            Public Property regionName As String = ""
        End Class

        Public Class AnywhereSection
            Public Property port As String = ""
        End Class

        Public Class ResSection
            Public Property port As Integer
            Public Property disableHTTPS As Boolean
        End Class

    End Class

    Partial Public Module MyriadRemoteShared
        ''' <summary>The debug configuration the library writes under.</summary>
        Public Property DebugConfig As Object

        Public Sub SetDebugMode(config As Object)
            DebugConfig = config
        End Sub
    End Module

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    ''' <summary>The reports the remote edit server makes.</summary>
    Public NotInheritable Class ReportsSr
        ''' <summary>A report: its title and lines.</summary>
        Public Class Report
            Public Property Title As String = ""
            Public Property Lines As New List(Of String)
        End Class
    End Class

End Namespace
