' Runs two scheduled-log reports for the calling remote connection: one filtered to a single media
' item and one for listener requests. Both methods follow the same order of steps. Each finds the
' RemoteConnection by its SignalR connection id and updates its message-received date. If the
' requested station id is negative, it uses the station selected on the connection. It then gives
' a report object the connection's database, that station's playout log and the UTC date range,
' and awaits the report into a new list. Results and exceptions both come back wrapped in an
' ObjectResult rather than thrown.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Reports

Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6
Imports GaldeLio.MyriadRemote6.Core

Imports System.Threading
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadDatabaseCore6.Reports.ScheduledLog
Imports GaldeLio.Common6.WinForms
Imports GaldeLio.IlmClient
Imports GaldeLio.MyriadNewsDatabaseCore6.News
Imports GaldeLio.Directory6

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements IConnectionSr, ISessionSr, ISecuritySr, IImporterGroupsSr, IPlayHistorySr, IReportsSr, MyriadNewsDatabaseCore6.INewsSr6, News.INewsSr, IVoiceTracksSr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, IScheduleSr, ILogSr, IMediaSr, IDirectorySr, MyriadTasks.ITasksSr, IAnalysisSr, ICredentialsSr, IDatabaseSr, IStationSr, IFavouritesSr, IOcpSr

#Region " Reports "
    ''' <summary>
    ''' Returns the report rows for params.MediaId between the two UTC dates, or an ObjectResult
    ''' carrying an error message or exception.
    ''' </summary>
    Public Async Function ReadScheduledLogMediaItemReport(ByVal params As IScheduleSr.ReadScheduledLogMediaItemReportParams) As Threading.Tasks.Task(Of ObjectResult(Of List(Of ReportItem))) Implements IScheduleSr.ReadScheduledLogMediaItemReport

        Const DebugModeMethod As DebugMode = DebugMode.Minimal

        ___BRDebug.EnterMethod2(DebugModeMethod, "", "ReadScheduledLogMediaItemReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 3870)

        Try

            ' The SignalR connection id is the session key that RemoteConnectionManager uses to
            ' find this client's RemoteConnection.
            Dim ConnectionId As String = Context.ConnectionId

            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(ConnectionId)

            With connection

                ' If the lookup gave Nothing, this first member call throws, and the outer Catch
                ' turns that into an error result.
                .UpdateMessageReceivedDate()

                ' handle -1, which is for whatever station has been selected on the RES
                If params.StationId < 0 Then params.StationId = .StationId
                ' This second check catches the case where the connection has no station either.
                ' For example, a request for -1 on a connection whose StationId is -1 returns the
                ' no-station text, and no report is run.
                If params.StationId < 0 Then

                    ___BRDebug.Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText, DebugModeMethod, DebugIndent.Level0)

                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)

                End If ' If stationId < 0 Then

                ' The log is looked up after the station substitution, so a -1 request reads the
                ' log of the connection's selected station.
                Dim playoutLog As MyriadLog = GetPlayoutLog(params.StationId)

                .AddToLog(String.Format(PlayoutStringResources.ReadingMediaItemScheduledLogReportMediaIDText, params.MediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

                Dim mediaItemReport As New ScheduledMediaItemReport With {.SilentMode = True}

                Dim db As MyriadDBConn = connection.MyriadDatabase

                With mediaItemReport

                    .MyriadDatabase = db
                    .Log = playoutLog

                    .MediaId = params.MediaId

                    ' The dates are passed through unchanged; nothing here checks that the start
                    ' comes before the end.
                    .StartDateUtc = params.StartDateTimeUtc
                    .EndDateUtc = params.EndDateTimeUtc

                    ' The report fills this list in place, and the list is returned only after the
                    ' await completes.
                    Dim Report As New List(Of ReportItem)

                    Try

                        ' CancellationToken.None means the client cannot cancel a long-running
                        ' report once it has started.
                        Await .CreateReportWorkAsync(Report, Nothing, CancellationToken.None)

                        Return New ObjectResult(Of List(Of ReportItem))(Report)

                    Catch ex As Exception

                        ' Report failures are returned as the exception without going through
                        ' ReportError, unlike failures caught by the outer Catch.
                        Return New ObjectResult(Of List(Of ReportItem))(ex)

                    End Try ' Try

                End With ' With mediaItemReport

            End With ' With connection

        Catch ex As Exception

            ' Any exception outside the report call ends up here, not only a missing connection,
            ' even though the message names only that case.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)

            Return New ObjectResult(Of List(Of ReportItem))(ex)

        Finally

            ' Runs on every exit, including the early no-station return, so each EnterMethod2 call
            ' is paired with an ExitMethod2 call.
            ___BRDebug.ExitMethod2(DebugModeMethod, "", "ReadScheduledLogMediaItemReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 3920)

        End Try ' Try

    End Function

    ''' <summary>
    ''' Same flow as the media item report, but with no media filter, so it covers every listener
    ''' request in the station's log for the date range.
    ''' </summary>
    Public Async Function ReadScheduledLogListenerRequestsReport(ByVal params As IScheduleSr.ScheduledLogReportParams) As Threading.Tasks.Task(Of ObjectResult(Of List(Of ReportItem))) Implements IScheduleSr.ReadScheduledLogListenerRequestsReport

        Const DebugModeMethod As DebugMode = DebugMode.Minimal

        ___BRDebug.EnterMethod2(DebugModeMethod, "", "ReadScheduledLogListenerRequestsReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 3925)

        Try

            Dim ConnectionId As String = Context.ConnectionId

            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(ConnectionId)

            With connection

                .UpdateMessageReceivedDate()

                ' handle -1, which is for whatever station has been selected on the RES
                If params.StationId < 0 Then params.StationId = .StationId
                If params.StationId < 0 Then

                    ___BRDebug.Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText, DebugModeMethod, DebugIndent.Level0)

                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)

                End If ' If stationId < 0 Then

                Dim playoutLog As MyriadLog = GetPlayoutLog(params.StationId)

                ' Unlike the media item report, the log entry takes no parameter, so it does not
                ' show the station or the dates.
                .AddToLog(PlayoutStringResources.ReadingScheduledLogListenerRequestsReportText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

                Dim listenerRequestsReport As New ScheduledLogListenerRequestsReport With {.SilentMode = True}

                Dim db As MyriadDBConn = connection.MyriadDatabase

                With listenerRequestsReport

                    .MyriadDatabase = db
                    .Log = playoutLog

                    .StartDateUtc = params.StartDateTimeUtc
                    .EndDateUtc = params.EndDateTimeUtc

                    Dim Report As New List(Of ReportItem)

                    Try

                        Await .CreateReportWorkAsync(Report, Nothing, CancellationToken.None)

                        Return New ObjectResult(Of List(Of ReportItem))(Report)

                    Catch ex As Exception

                        ' The exception comes back as the result instead of an empty list, so the
                        ' caller can tell a failed run from a period with no requests.
                        Return New ObjectResult(Of List(Of ReportItem))(ex)

                    End Try ' Try

                End With ' With listenerRequestsReport

            End With ' With connection

        Catch ex As Exception

            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)

            Return New ObjectResult(Of List(Of ReportItem))(ex)

        Finally

            ___BRDebug.ExitMethod2(DebugModeMethod, "", "ReadScheduledLogListenerRequestsReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 3972)

        End Try ' Try

    End Function
#End Region ' Reports

End Class
