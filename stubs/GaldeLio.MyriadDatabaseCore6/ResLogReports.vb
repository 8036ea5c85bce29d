' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' reports and tasks that part 005's log, schedule, reports and play history
' pieces of the remote edit hub (ConnectionSr) run. The most-played report counts the plays the play log
' kept in memory holds (part 001 writes them); the scheduled-log, item-tested, duplicate-media and
' clock-assignment reports need SQL Server's history, which is not here, so they add no lines. A task's
' ExecuteAsync runs nothing here, so the task fails.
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

        ''' <summary>No scheduled-log history is stored here: no line is added.</summary>
        Protected Overridable Function FindLines() As List(Of ReportItem)
            Return New List(Of ReportItem)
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
        ''' <summary>No media library is stored here, so no duplicates are found.</summary>
        Public Function FindDuplicatesAsync() As Task(Of List(Of DuplicateMediaResult))
            Return Task.FromResult(New List(Of DuplicateMediaResult))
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

    Public Class ScheduledMediaItemReport
        Inherits ResLogReportBase
        Public Property MediaId As Integer
    End Class

    Public Class ScheduledLogListenerRequestsReport
        Inherits ResLogReportBase
    End Class

    Namespace SchedulingReports
        Public Class ClockAssignmentsReport
            Inherits ResLogReportBase
            Public Sub New(database As MyriadDatabase, stationId As Integer)
                MyriadDatabase = database
                Me.StationId = stationId
            End Sub
        End Class
    End Namespace

    Namespace ScheduledLog
        Public Class ScheduledHourInformationReport
            Inherits ResLogReportBase
        End Class
        Public Class ScheduleWarningsReport
            Inherits ResLogReportBase
        End Class
        Public Class ScheduledHourSummaryReport
            Inherits ResLogReportBase
        End Class
        Public Class ScheduledLogDiscrepancyReport
            Inherits ResLogReportBase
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
