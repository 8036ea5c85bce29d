' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): what part
' 005's Traffic, Station and Database Web API controllers use of it: where a station's advert logs are
' written (one file a day in a folder the station's settings name) and the line an advert takes there,
' played adverts as a traffic system reads them, the replication dates the database and station
' settings carry (as the hub sets them for a replication client), queue messages to a station's programs (kept,
' as the service-bus client keeps its topic messages), the enabler-code cache and the OCP location a
' station is registered with, and the copyright report made from a station's plays.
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

        ''' <summary>When the station's schedule and scheduled log were last replicated.</summary>
        Public Property LastScheduleReplicationUtc As Date
        Public Property LastScheduledLogReplicationUtc As Date

    End Class

    Partial Public Class MyriadDatabaseBase
        Partial Public Class DatabaseSettingsClass
            ''' <summary>When the primary database was last reached and its media replicated.</summary>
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

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.PlayHistory

    Partial Public Class CopyrightReportResultItem
        ''' <summary>The plays the line counts.</summary>
        Public Property PlayLog As List(Of PlayLogItemViewModel)
    End Class

    ''' <summary>The copyright report made from a station's plays: one line per media item played, with its play count and plays.</summary>
    Public NotInheritable Class PlayHistoryShared

        Public Class RunCopyrightParams
            Public Property MyriadDatabase As MyriadDatabase
            Public Property StationId As Integer
            Public Property Format As CopyrightReportFormat
            Public Property PlayLogs As List(Of PlayLogItemViewModel)
        End Class

        Public Shared Function RunCopyrightReportAsync(params As RunCopyrightParams) As Task(Of ObjectResult(Of List(Of CopyrightReportResultItem)))
            If params?.PlayLogs Is Nothing Then Return Task.FromResult(Of ObjectResult(Of List(Of CopyrightReportResultItem)))(Nothing)
            Dim lines = params.PlayLogs.GroupBy(Function(p) p.MediaId).
                Select(Function(g) New CopyrightReportResultItem With {.MediaId = g.Key, .Title = g.First().Title, .Artist = g.First().Artist, .PlayCount = g.Count(), .PlayLog = g.ToList()}).ToList()
            Return Task.FromResult(New ObjectResult(Of List(Of CopyrightReportResultItem))(lines))
        End Function

        ''' <summary>The report formats the database holds: none are stored here.</summary>
        Public Shared Function ReadAvailableCopyrightReportFormats(database As MyriadDatabase) As List(Of CopyrightReportFormat)
            Return New List(Of CopyrightReportFormat)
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

Namespace GaldeLio.MyriadDatabaseCore6.OCP

    Partial Public Class OcpStorage

        Private ReadOnly _OcpLocations As New Concurrent.ConcurrentDictionary(Of Integer, Integer)

        ''' <summary>The OCP location a station is registered with (location 0: none).</summary>
        Public Function ReadOCPLocationAsync(stationId As Integer) As Task(Of ObjectResult(Of OCPStationLocation))
            Dim locationId As Integer
            _OcpLocations.TryGetValue(stationId, locationId)
            Return Task.FromResult(New ObjectResult(Of OCPStationLocation)(New OCPStationLocation With {.StationId = stationId, .OCPLocationId = locationId}))
        End Function

    End Class

    ''' <summary>The OCP program's location that a station's now-playing outputs run at.</summary>
    Public Class OCPStationLocation
        Public Property StationId As Integer
        Public Property OCPLocationId As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Connections

    Partial Public Module AuthorizedOpenApiConnections
        ''' <summary>Forgets the user validated by the token (a deleted or revoked token).</summary>
        Public Sub RemoveValidatedUserInfo(token As String)
            If token Is Nothing Then Exit Sub
            Dim removed As ValidatedUserInfo = Nothing
            _Cache.TryRemove(token, removed)
        End Sub
    End Module

End Namespace
