' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' reports and tasks that part 005's log, schedule, reports and play history
' pieces of the remote edit hub (ConnectionSr) run. The reports read what is kept in memory: the
' most-played report counts the play log's plays (part 001 writes them); the scheduled-log reports read
' the station log's hours from the start to the end hour (UTC) -- each hour's items and length, its item
' types, an item's hours, and the discrepancies between the log and the play log; the clock-assignment
' report gives each hour the clock its assignment set assigns (picked as the auto-scheduler picks it); the
' duplicate-media report groups the library's items that share a title and artist. The other reports
' (items tested, schedule warnings, listener requests, AI voice links) need SQL Server's history, which
' is not here, so they add no lines. A task's ExecuteAsync runs nothing here, so the task fails.
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.PlayHistory
Imports GaldeLio.MyriadDatabaseCore6.Reports

Namespace GaldeLio.MyriadDatabaseCore6.Reports

    ''' <summary>What every report is given, and its run; the lines it finds are added to the list.</summary>
    Public MustInherit Class ResLogReportBase
        Public Property SilentMode As Boolean
        Public Property MyriadDatabase As MyriadDatabase
        Public Property DirectoryDatabase As Object
        Public Property Log As MyriadLog
        Public Property StationId As Integer
        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date

        ''' <summary>The report's lines; a report that reads nothing held here adds none.</summary>
        Protected Overridable Function FindLines() As List(Of ReportItem)
            Return New List(Of ReportItem)
        End Function

        ''' <summary>The log's items from the start hour to the end hour, with the hour (UTC) each is in.</summary>
        Protected Function LogItemsByHour() As List(Of (Hour As Date, Item As LogItem))
            If Log Is Nothing Then Return New List(Of (Hour As Date, Item As LogItem))
            Return Log.ReadItems(New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(StartDateUtc), 0), New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(EndDateUtc), MyriadLog.SequenceLastHourIndex), LogItemAdditionalInfoEnum.None).
                Select(Function(i) (LogItemSequence.GetUtcDateTimeFromSequenceBase(i.ItemSequence.SequenceBase), i)).ToList
        End Function

        Protected Shared Function HourOf(dateUtc As Date) As Date
            Return New Date(dateUtc.Year, dateUtc.Month, dateUtc.Day, dateUtc.Hour, 0, 0, DateTimeKind.Utc)
        End Function

        ''' <summary>A line captioned with the hour (UTC).</summary>
        Protected Shared Function HourLine(hourUtc As Date, value As String) As ReportItem
            Return New ReportItem With {.Caption = hourUtc.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture), .Value = value}
        End Function

        Public Function CreateReportWorkAsync(items As List(Of ReportItem), Optional progress As Object = Nothing, Optional cancelToken As CancellationToken = Nothing) As Task(Of Boolean)
            items?.AddRange(FindLines())
            Return Task.FromResult(True)
        End Function
    End Class

    Public Class DuplicateMediaReport
        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property Params As DuplicateMediaReportParams
        Public Sub New(database As MyriadDatabase, params As DuplicateMediaReportParams)
            MyriadDatabase = database
            Me.Params = params
        End Sub
        ''' <summary>The groups of the library's items with the same title and artist (case ignored), each in media id order.</summary>
        Public Function FindDuplicatesAsync() As Task(Of List(Of DuplicateMediaResult))
            Return Task.FromResult(If(MyriadDatabase?.Media.ReadAllItems(), New List(Of MyriadMediaEngineCore6.MediaItem)).
                GroupBy(Function(i) (If(i.ItemTitle, "").ToUpperInvariant, i.ArtistNames.ToUpperInvariant)).Where(Function(g) g.Count > 1).
                Select(Function(g) New DuplicateMediaResult With {.MediaIds = g.Select(Function(i) i.MediaId).ToList}).ToList)
        End Function
    End Class

    Public Class TopItemTestedItemsReport
        Inherits ResLogReportBase
        Public Property ItemType As MyriadCore6.MediaItemTypes
    End Class

    Public Class ItemTestedItemsReport
        Inherits ResLogReportBase
        Public Enum ReportTypeEnum
            ItemTestedInLogItem = 0
            ItemTestedMediaItem = 1
        End Enum
        Public ReadOnly Property ReportType As ReportTypeEnum
        Public Property LogItem As LogItem
        Public Property MediaItem As MyriadMediaEngineCore6.MediaItem
        Public Sub New(reportType As Integer)
            Me.ReportType = CType(reportType, ReportTypeEnum)
        End Sub
    End Class

    ''' <summary>The hours of the log that hold the item.</summary>
    Public Class ScheduledMediaItemReport
        Inherits ResLogReportBase
        Public Property MediaId As Integer
        Protected Overrides Function FindLines() As List(Of ReportItem)
            Return LogItemsByHour().Where(Function(h) If(h.Item.MediaItem?.MediaId, 0) = MediaId).Select(Function(h) HourLine(h.Hour, h.Item.MediaItem.ItemTitle)).ToList
        End Function
    End Class

    Public Class ScheduledLogListenerRequestsReport
        Inherits ResLogReportBase
    End Class

    Namespace SchedulingReports
        ''' <summary>Each hour's clock: the clock assigned to its weekday and hour (local time) by the set whose dates cover its day, else the default set.</summary>
        Public Class ClockAssignmentsReport
            Inherits ResLogReportBase
            Public Sub New(database As MyriadDatabase, stationId As Integer)
                MyriadDatabase = database
                Me.StationId = stationId
            End Sub
            Protected Overrides Function FindLines() As List(Of ReportItem)
                Dim lines As New List(Of ReportItem)
                If MyriadDatabase?.ScheduleStorage Is Nothing Then Return lines
                Dim hourUtc = HourOf(StartDateUtc)
                While hourUtc <= EndDateUtc
                    Dim found = MyriadDatabase.ScheduleStorage.FindAssignedClockAsync(StationId, hourUtc.ToLocalTime()).Result
                    lines.Add(HourLine(hourUtc, If(found.Clock Is Nothing, "No clock assigned", $"{found.AssignmentSet.SetName}: {found.Clock.ClockName}")))
                    hourUtc = hourUtc.AddHours(1)
                End While
                Return lines
            End Function
        End Class
    End Namespace

    Namespace ScheduledLog
        ''' <summary>Each hour of the log: its item count and length.</summary>
        Public Class ScheduledHourInformationReport
            Inherits ResLogReportBase
            Protected Overrides Function FindLines() As List(Of ReportItem)
                Return LogItemsByHour().GroupBy(Function(h) h.Hour).Select(Function(g) HourLine(g.Key, $"{g.Count} items, {TimeSpan.FromTicks(g.Sum(Function(h) If(h.Item.MediaItem?.TotalLength.Ticks, 0L)))}")).ToList
            End Function
        End Class
        Public Class ScheduleWarningsReport
            Inherits ResLogReportBase
        End Class
        ''' <summary>Each hour of the log: how many items of each type it holds.</summary>
        Public Class ScheduledHourSummaryReport
            Inherits ResLogReportBase
            Protected Overrides Function FindLines() As List(Of ReportItem)
                Return LogItemsByHour().GroupBy(Function(h) h.Hour).Select(Function(g) HourLine(g.Key, String.Join("; ", g.GroupBy(Function(h) If(h.Item.MediaItem?.ItemType, h.Item.ItemType)).Select(Function(t) $"{t.Key} {t.Count}")))).ToList
            End Function
        End Class
        ''' <summary>The items the log holds in an hour that the station's play log does not (scheduled, not played), then the plays the log does not hold in their hour (played, not scheduled).</summary>
        Public Class ScheduledLogDiscrepancyReport
            Inherits ResLogReportBase
            Protected Overrides Function FindLines() As List(Of ReportItem)
                If MyriadDatabase Is Nothing OrElse Log Is Nothing Then Return New List(Of ReportItem)
                Dim scheduled = LogItemsByHour().Where(Function(h) h.Item.MediaItem IsNot Nothing).Select(Function(h) (h.Hour, h.Item.MediaItem)).ToList
                Dim played = MyriadDatabase.PlayLog.Items.Where(Function(p) p.StationId = Log.StationId AndAlso p.MediaItem IsNot Nothing AndAlso p.StartDateTimeUtc >= HourOf(StartDateUtc) AndAlso p.StartDateTimeUtc < HourOf(EndDateUtc).AddHours(1)).
                    OrderBy(Function(p) p.StartDateTimeUtc).Select(Function(p) (HourOf(p.StartDateTimeUtc), p.MediaItem)).ToList
                Dim missing = Function(these As List(Of (Date, MyriadMediaEngineCore6.MediaItem)), others As List(Of (Date, MyriadMediaEngineCore6.MediaItem)), text As String) these.
                    Where(Function(x) Not others.Any(Function(o) o.Item1 = x.Item1 AndAlso o.Item2.MediaId = x.Item2.MediaId)).Select(Function(x) HourLine(x.Item1, $"{x.Item2.ItemTitle}: {text}"))
                Return missing(scheduled, played, "scheduled, not played").Concat(missing(played, scheduled, "played, not scheduled")).ToList
            End Function
        End Class
        Public Class AiVoiceLinkCreationReport
            Inherits ResLogReportBase
            Public Sub New(database As MyriadDatabase, stationId As Integer)
                MyriadDatabase = database
                Me.StationId = stationId
            End Sub
        End Class
    End Namespace

    Namespace PlayLog
        ''' <summary>The items the station's play log holds most plays of, most played first.</summary>
        Public Class MostPlayedReport
            Inherits ResLogReportBase
            Public Property Params As Object
            Protected Overrides Function FindLines() As List(Of ReportItem)
                If MyriadDatabase Is Nothing Then Return New List(Of ReportItem)
                Return MyriadDatabase.PlayLog.Items.Where(Function(p) p.StationId = StationId AndAlso p.StartDateTimeUtc >= StartDateUtc AndAlso p.StartDateTimeUtc <= EndDateUtc AndAlso p.MediaItem IsNot Nothing).
                    GroupBy(Function(p) p.MediaItem.MediaId).OrderByDescending(Function(g) g.Count()).
                    Select(Function(g) New ReportItem With {.Caption = g.First().MediaItem.ItemTitle, .Value = g.Count().ToString(Globalization.CultureInfo.InvariantCulture)}).ToList()
            End Function
        End Class
    End Namespace

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class PlayLogStorage

        ''' <summary>The plays kept for the station between the two times, oldest first.</summary>
        Public Function ReadDisplayItemsAsync(params As IPlayLog.ReadDisplayItemsParams) As Task(Of List(Of PlayLogItemViewModel))
            If params Is Nothing Then Return Task.FromResult(Of List(Of PlayLogItemViewModel))(Nothing)
            Return Task.FromResult(Items.Where(Function(p) (params.StationId <= 0 OrElse p.StationId = params.StationId) AndAlso
                p.StartDateTimeUtc >= params.StartDateTimeUtc AndAlso p.StartDateTimeUtc <= params.EndDateTimeUtc).
                OrderBy(Function(p) p.StartDateTimeUtc).
                Select(Function(p) New PlayLogItemViewModel With {.MediaId = If(p.MediaItem?.MediaId, 0), .Title = If(p.MediaItem?.ItemTitle, ""), .PlayedDateTimeUtc = p.StartDateTimeUtc}).ToList())
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskBase

        ''' <summary>Runs the prepared task; nothing prepared runs here, so the task fails.</summary>
        Public Function ExecuteAsync() As Task
            Status = TaskStatusEnum.Failed
            Return Task.CompletedTask
        End Function

    End Class

End Namespace
