' Removes scheduled log content over a range of hours for a remote client. It checks parameters,
' connection, database, station and the user's mass-edit log permission in that order, returning a
' failure result at the first that fails. A progress tracker is then built, and its events are
' wired to the calling client through the static hub context before the display is requested. The
' hour range is widened to whole hours and run through an UnScheduler, and the outcome is written
' to the connection log. The handlers are detached and the display released in a Finally block,
' whatever the outcome.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.Logs
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.Scheduling
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements IStationSr
    Implements Core.MyriadTasks.ITasksSr
    Implements IConnectionSr
    Implements IImporterGroupsSr
    Implements IDirectorySr
    Implements ILogSr
    Implements IScheduleSr
    Implements IMediaSr
    Implements ISecuritySr

#Region "Scheduling"

    Public Async Function UnScheduleLog(params As UnScheduleParams, callbackId As Integer) As Task(Of ObjectResult(Of UnScheduleResult)) Implements IScheduleSr.UnScheduleLog
        Try
            BRDebug.EnterMethod(DebugMode.Inner)
            ' Missing params are rejected before the inner Try, so no connection lookup or
            ' activity update happens for them.
            If params Is Nothing Then
                Return New ObjectResult(Of UnScheduleResult)(New UnScheduleResult(False,
                                                                                  DatabaseResources.NoParamsSuppliedText)).ReportDebugResult(DebugMode.Inner, "No params supplied")
            End If

            Try
                Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                connection.UpdateMessageReceivedDate()

                If connection.MyriadDatabase Is Nothing Then Return _
                    New ObjectResult(Of UnScheduleResult)(New UnScheduleResult(False,
                                                                               PlayoutStringResources.NoDatabaseOpenedText)) _
                            .ReportDebugResult(DebugMode.Inner, "No DB open")

                ' A negative StationId is treated as no station selected.
                If connection.StationId < 0 Then Return _
                    New ObjectResult(Of UnScheduleResult)(New UnScheduleResult(False, DatabaseResources.NoStationSelectedText)) _
                        .ReportDebugResult(DebugMode.Inner, DatabaseResources.NoStationSelectedText)

                ' The null-conditional chain treats a missing user, permission set or log
                ' permission as not logged in. This check must precede the next one, which
                ' dereferences the same chain without guards.
                If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then Return _
                    New ObjectResult(Of UnScheduleResult)(New UnScheduleResult(False,
                                                                               GeneralResources _
                                                                                   .NotLoggedInText)) _
                            .ReportDebugResult(DebugMode.Inner, "Not logged in")

                If Not connection.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely Then Return _
                    New ObjectResult(Of UnScheduleResult)(New UnScheduleResult(False,
                                                                               PlayoutStringResources _
                                                                                   .NoPermissionsToMassEditLogRemotelyByAddingANewHourText)) _
                            .ReportDebugResult(DebugMode.Inner, "Doesn't have CanMassEditLogRemotely permissions")

                ' The static hub context lets the tracker's event handlers reach the caller by
                ' SessionId. If it is Nothing, no progress is forwarded, but the unscheduling
                ' still runs.
                Dim hub = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, Core.ICallbackSr)()

                ' The caption uses the raw, not yet widened hours. If they fall in different hours
                ' it shows the span rounded with .NET's default round-half-to-even, so 10:00 to
                ' 12:30 gives 2.5 and shows 2. Otherwise it shows the first hour in local time.
                Dim progressDisplay = New ProgressClassTracker With
                                      {.MultiLine = True, .ShowSuccess = True,
                                       .MultiLineCaption =
                                       String.Format(SchedulingResources.UnSchedule0Text,
                                                     If(Not IsSameHour(params.FirstHourUtc, params.LastHourUtc),
                                                        Math.Round((params.LastHourUtc - params.FirstHourUtc) _
                                                            .TotalHours, 0),
                                                        params.FirstHourUtc.ToLocalTime.ToString))}

                If hub IsNot Nothing Then
                    AddHandler progressDisplay.CurrentActionCaptionChangedEvent,
                        AddressOf hub.Clients.Client(connection.SessionId).OnProgressDisplayOnCurrentActionCaptionChanged

                    AddHandler progressDisplay.ActionAdded,
                        AddressOf hub.Clients.Client(connection.SessionId).OnProgressActionAdded

                    AddHandler progressDisplay.ProgressActionItemPropertyChanged,
                        AddressOf hub.Clients.Client(connection.SessionId).OnProgressActionItemPropertyChanged

                    ' Handlers are attached before the display is requested, so the client
                    ' receives no progress events for a display it hasn't been asked to show. The
                    ' callbackId lets the client match the display to its call.
                    hub?.Clients?.Client(connection.SessionId).ProgressRequestDisplay(callbackId, progressDisplay)

                End If

                ' The tracker and SilentMode travel inside params, which UnScheduleAsync consumes.
                params.Progress = progressDisplay

                params.SilentMode = True

                Dim scheduler = New UnScheduler(connection.MyriadDatabase, connection.StationId, connection.MyriadUser)


                ' The range is widened to whole hours: the first hour is cut back to :00:00 and
                ' the last is extended to :59:59 below. For example, 10:25 to 12:10 becomes
                ' 10:00:00 to 12:59:59. Both are stamped as UTC, and sub-second parts are dropped.
                params.FirstHourUtc = New Date(params.FirstHourUtc.Year, params.FirstHourUtc.Month,
                                               params.FirstHourUtc.Day,
                                               params.FirstHourUtc.Hour, 0, 0, DateTimeKind.Utc)

                params.LastHourUtc = New Date(params.LastHourUtc.Year, params.LastHourUtc.Month,
                                              params.LastHourUtc.Day, params.LastHourUtc.Hour, 59, 59,
                                              DateTimeKind.Utc)

                Try

                    Dim results As UnScheduleResult =
                            Await scheduler.UnScheduleAsync(params)

                    ' Success is logged with both bounds in local short date-time format, together
                    ' with the scheduler's UnSchedulingResult.
                    connection.AddToLog(
                        String.Format(PlayoutStringResources.UnScheduleLogValueToValueSuccessText,
                                      params.FirstHourUtc.ToLocalTime.ToString("g"),
                                      params.LastHourUtc.ToLocalTime.ToString("g"),
                                      results.UnSchedulingResult),
                        AppLogItemStruct.SourceTypeEnum.System, RemoteLogging.LoggingLevelEnum.Information)

                    ' The scheduler's FailureReason is copied into FailMessage, so a run that
                    ' completes but reports a failure still carries its reason to the client.
                    Return _
                        New ObjectResult(Of UnScheduleResult)(results) _
                            With {.FailMessage = results.FailureReason} _
                            .ReportDebugResult(DebugMode.Inner, "Result", results.UnSchedulingResult)
                Catch appE As Exception
                    ' Exceptions from the unscheduling or the logging are returned as an error
                    ' result; the Finally below still runs first.
                    Return New ObjectResult(Of UnScheduleResult)(appE _
                        ).ReportDebugError(DebugMode.Inner, "couldn't start the scheduling process")
                Finally
                    ' The display is released with the same callbackId it was requested under, in
                    ' every outcome, so the client's progress view does not stay open after the
                    ' call ends.
                    If hub IsNot Nothing Then
                        RemoveHandler progressDisplay.CurrentActionCaptionChangedEvent,
                                      AddressOf hub.Clients.Client(connection.SessionId).OnProgressDisplayOnCurrentActionCaptionChanged

                        RemoveHandler progressDisplay.ActionAdded,
                                      AddressOf hub.Clients.Client(connection.SessionId).OnProgressActionAdded

                        RemoveHandler progressDisplay.ProgressActionItemPropertyChanged,
                                      AddressOf hub.Clients.Client(connection.SessionId).OnProgressActionItemPropertyChanged

                        hub?.Clients?.Client(connection.SessionId).ProgressReleaseDisplay(callbackId)

                    End If
                End Try
            Catch e As Exception
                ' This outer handler covers failures before the inner Try, such as the connection
                ' lookup and the permission checks.
                Return New ObjectResult(Of UnScheduleResult)(e _
                    ).ReportDebugError(DebugMode.Inner, , "couldn't find connection")
            End Try
        Finally
            BRDebug.ExitMethod(DebugMode.Inner)
        End Try

    End Function

#End Region
End Class
