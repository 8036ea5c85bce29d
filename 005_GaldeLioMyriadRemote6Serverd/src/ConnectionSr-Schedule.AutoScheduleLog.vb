' Runs an automatic scheduling pass over a range of hours on the caller's open database and
' station, and reports progress to that caller. It finds the calling connection from the SignalR
' connection id. If the database, station, login or mass-edit permission is missing, it returns a
' failed result with a message. Otherwise it hooks this hub's handlers to a progress tracker's
' events, asks the client to show a progress display, and widens the range to whole hours before
' scheduling. Errors come back inside the result instead of being thrown, and the client display
' is released whatever the outcome.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Logging
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Models
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AutoSchedule
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Commands"
    ''' <summary>
    ''' Automatically schedules spot based on schedule parameters
    ''' </summary>
    Public Async Function AutoScheduleLog(params As AutoScheduleParams, callbackId As Integer) As Task(Of ObjectResult(Of AutoScheduleResult))
        Const procName = "AutoScheduleLog"
        ___BRDebug.EnterMethod2(, "", procName, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 792)
        ' This return comes before the outer Try, so the Finally that logs the method exit never
        ' runs and the exit must be logged here.
        If params Is Nothing Then
            ___BRDebug.ExitMethod2(, "No params supplied", procName, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 795)
            Return New ObjectResult(Of AutoScheduleResult)(New AutoScheduleResult(False), MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParamsSuppliedText)
        End If

        Try
            ' A failure anywhere in this outer block, including this lookup, reaches the outer
            ' Catch and comes back as a failed result.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            Dim progressTracker As ProgressClassTracker

            ' The receive date is updated before any checks, so a refused request still counts as
            ' activity.
            remoteConnection.UpdateMessageReceivedDate()
            ' The checks run in order and each returns its own message; these returns are inside
            ' the Try, so the outer Finally still logs the exit.
            If remoteConnection.MyriadDatabase Is Nothing Then
                ___BRDebug.Append("No DB open")
                Return New ObjectResult(Of AutoScheduleResult)(New AutoScheduleResult(False), PlayoutStringResources.NoDatabaseOpenedText)
            ElseIf remoteConnection.StationId < 0 Then
                ___BRDebug.Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of AutoScheduleResult)(New AutoScheduleResult(False), MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            ElseIf remoteConnection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in")
                Return New ObjectResult(Of AutoScheduleResult)(New AutoScheduleResult(False), Localisation.My.Resources.GeneralResources.NotLoggedInText)
            ElseIf remoteConnection.MyriadUser?.MyriadPermissions.Log.CanMassEditLogRemotely = False Then
                ___BRDebug.Append("Doesn't have CanMassEditLogRemotely permissions")
                Return New ObjectResult(Of AutoScheduleResult)(New AutoScheduleResult(False), PlayoutStringResources.NoPermissionsToMassEditLogRemotelyByAddingANewHourText)
            End If

            ' When no hub context is available, no progress handlers are hooked and no client
            ' display is requested.
            Dim hubSr = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()

            ' The caption uses raw times, taken before they are rounded to whole hours. If both
            ' fall in the same hour it shows the local start time; otherwise it shows the rounded
            ' span, e.g. 10:15 to 13:50 is 3.58 hours, shown as 4.
            progressTracker = New ProgressClassTracker() With {
                .MultiLine = True,
                .ShowSuccess = True,
                .MultiLineCaption = String.Format(MyriadDatabaseCore6.My.Resources.SchedulingResources.AutoSchedule0Text, If(ModGeneral.IsSameHour(params.FirstHourUtc, params.LastHourUtc), params.FirstHourUtc.ToLocalTime.ToString, Math.Round((params.LastHourUtc - params.FirstHourUtc).TotalHours, 0)))
            }

            If hubSr IsNot Nothing Then
                ' Each handler added here is removed again in the inner Finally with the same
                ' delegate.
                AddHandler progressTracker.CurrentActionCaptionChangedEvent, AddressOf CurrentActionCaptionChanged
                AddHandler progressTracker.ActionAdded, AddressOf UpdateCurrentActionCaption
                AddHandler progressTracker.ProgressActionItemPropertyChanged, AddressOf ProgressTracker_ProgressActionItemPropertyChanged
                hubSr?.Clients?.Client(remoteConnection.SessionId).ProgressRequestDisplay(callbackId, progressTracker)
            End If
            ' The user, tracker and silent flag travel to the scheduler inside params.
            params.CurrentUser = remoteConnection.MyriadUser
            params.Progress = progressTracker
            params.SilentMode = True

            Dim scheduler = New AutoSchedule(remoteConnection.MyriadDatabase, remoteConnection.StationId, Nothing)

            ' The range becomes whole hours, e.g. 10:25 becomes 10:00:00 and 13:10 becomes
            ' 13:59:59. Kind is set to Utc without converting, so the clock values are kept as
            ' given.
            params.FirstHourUtc = New Date(params.FirstHourUtc.Year, params.FirstHourUtc.Month, params.FirstHourUtc.Day, params.FirstHourUtc.Hour, 0, 0, DateTimeKind.Utc)
            params.LastHourUtc = New Date(params.LastHourUtc.Year, params.LastHourUtc.Month, params.LastHourUtc.Day, params.LastHourUtc.Hour, 59, 59, DateTimeKind.Utc)

            Try
                Dim result = Await scheduler.AutoScheduleAsync(params, Nothing)
                ' The log entry shows the widened range in local time with the "g" format, plus
                ' the scheduling result.
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.ScheduleLogValueToValueSuccessText, params.FirstHourUtc.ToLocalTime.ToString("g"), params.LastHourUtc.ToLocalTime.ToString("g"), result.SchedulingResult))
                ___BRDebug.Append("Result: " & CStr(result.SchedulingResult))
                Return New ObjectResult(Of AutoScheduleResult)(result)
            Catch ex As Exception
                ___BRDebug.ReportError("couldn't start the scheduling process", ex, True)
                Return New ObjectResult(Of AutoScheduleResult)(ex)
            Finally
                ' This runs on success and on failure, so the client's progress display is always
                ' released.
                If hubSr IsNot Nothing Then
                    RemoveHandler progressTracker.CurrentActionCaptionChangedEvent, AddressOf CurrentActionCaptionChanged
                    RemoveHandler progressTracker.ActionAdded, AddressOf UpdateCurrentActionCaption
                    RemoveHandler progressTracker.ProgressActionItemPropertyChanged, AddressOf ProgressTracker_ProgressActionItemPropertyChanged
                    hubSr?.Clients?.Client(remoteConnection.SessionId).ProgressReleaseDisplay(callbackId)
                End If
            End Try
        Catch ex As Exception
            ' Reaching here means the failure came from the lookup, the checks or the setup, not
            ' from the scheduling itself.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of AutoScheduleResult)(ex)
        Finally
            ___BRDebug.ExitMethod2(, "", procName, "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 938)
        End Try
    End Function

#End Region

End Class
