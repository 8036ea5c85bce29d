' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): what part
' 005's Traffic, Station and Database Web API controllers use of it: where a station's advert logs are
' written (one file a day in a folder the station's settings name) and the line an advert takes there,
' played adverts as a traffic system reads them, the replication dates the database and station
' settings carry (none replicated here: they stay unset), queue messages to a station's programs (kept,
' as the service-bus client keeps its topic messages), the enabler-code cache, housekeeping and the
' database file statistics report (no SQL Server: no files to report).
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class StationSettings

        Partial Public Class LogExportLocation

            ''' <summary>The folder the day files are written to.</summary>
            Public Property Folder As String = ""
            ''' <summary>A day file's name: a .NET date format.</summary>
            Public Property FilenameFormat As String = "yyyyMMdd'.log'"
            ''' <summary>Name files (and time their lines) by UTC rather than local dates.</summary>
            Public Property UseUTCForFilenames As Boolean

            ''' <summary>The day's file (no file when no folder is set); allDays asks for no more than the day here.</summary>
            Public Function GetLogFilenames(day As Date, allDays As Boolean) As List(Of String)
                If String.IsNullOrWhiteSpace(Folder) Then Return New List(Of String)
                Return New List(Of String) From {IO.Path.Combine(Folder, day.ToString(FilenameFormat, Globalization.CultureInfo.InvariantCulture))}
            End Function

        End Class

        ''' <summary>When the station's schedule and scheduled log were last replicated (never here).</summary>
        Public Property LastScheduleReplicationUtc As Date
        Public Property LastScheduledLogReplicationUtc As Date

    End Class

    Partial Public Class MyriadDatabaseBase
        Partial Public Class DatabaseSettingsClass
            ''' <summary>When the primary database was last reached and its media replicated (never here).</summary>
            Public Property LastReplicationConnectUtc As Date
            Public Property LastMediaReplicationUtc As Date
        End Class
    End Class

    ''' <summary>The lines of a scheduled log file.</summary>
    Public Class ScheduledLogFile

        Public Class Adverts

            ''' <summary>An advert's line: its time, type, media id, title, scheduler reference, length (seconds) and notes, tab-separated.</summary>
            Public Shared Function CreateAutoFormatLogFileLine(time As Date, itemType As String, mediaReference As String, title As String, schedulerReference As String,
                                                               duration As TimeSpan, notes As String, sequence As Integer, source As String) As String
                Return String.Join(vbTab, time.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture), If(itemType, ""), If(mediaReference, ""),
                                   If(title, ""), If(schedulerReference, ""), CLng(duration.TotalSeconds).ToString(Globalization.CultureInfo.InvariantCulture), If(notes, ""))
            End Function

        End Class

    End Class

    Partial Public Class MyriadDatabase

        ''' <summary>The enabler codes are read afresh each time here: there is no cache to clear.</summary>
        Public Sub ClearStationEnablerCodeCache()
        End Sub

        ''' <summary>Housekeeping of the database: what is kept here is in memory and needs none.</summary>
        Public Function CheckAndRunHousekeepingAsync(force As Boolean, progress As Object) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.PlayHistory

    Partial Public Class PlayLogItemViewModel
        ''' <summary>The played item as a traffic system reads an advert's play.</summary>
        Public Function ToAdvertLogItem() As MyriadMediaEngineCore6.Adverts.AdvertLogItem
            Return New MyriadMediaEngineCore6.Adverts.AdvertLogItem With {.DateTimeUtc = PlayedDateTimeUtc, .MediaId = MediaId, .AdvertTitle = Title}
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports.Database

    ''' <summary>The sizes of the database's files: there is no SQL Server here, so the report has no lines.</summary>
    Public Class DatabaseFileStatsReport
        Public Property SilentMode As Boolean
        Public Property StationDatabase As MyriadDatabase

        Public Function CreateReportWorkAsync(items As List(Of ReportItem), progress As Object, cancellation As Object) As Task
            Return Task.CompletedTask
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.AzureMethods

    Partial Public Class AzureMessagingProvider

        Public ReadOnly Property SentQueueMessages As New List(Of Tuple(Of QueueStructure, ServiceMessageBase))

        ''' <summary>Sends a message on a queue: kept, as no service bus is reached.</summary>
        Public Function SendQueueMessageAsync(queue As QueueStructure, message As ServiceMessageBase, silentMode As Boolean) As Task(Of Boolean)
            SyncLock SentQueueMessages
                SentQueueMessages.Add(Tuple.Create(queue, message))
            End SyncLock
            Return Task.FromResult(True)
        End Function

    End Class

End Namespace
