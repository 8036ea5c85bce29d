' Two SignalR hub methods start long-running log-editing tasks for a station, one to unschedule
' the log and one to remove adverts from it. Both follow the same path: resolve the caller's
' connection, check the database, station and permissions, refuse while any scheduling task
' already exists for that station, then create, register, prepare and start the task. Each method
' returns a GuidResult that carries either the new task's guid or a failure message. Any task that
' was registered but fails preparation or start is removed from the task manager before returning.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IScheduleSr
    ' ReSharper disable once MemberCanBePrivate.Global
    Public Async Function UnScheduleLogByTask(params As IScheduleSr.UnScheduleLogByTaskParams, callbackId As Integer) As Task(Of GuidResult) Implements IScheduleSr.UnScheduleLogByTask
        ___BRDebug.EnterMethod2()
        If params Is Nothing Then
            ' This early return sits outside the Try, so the Finally below does not run for it and
            ' the exit has to be logged here.
            ___BRDebug.ExitMethod2(, "No params supplied")
            Return New GuidResult(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParamsSuppliedText)
        End If

        Try
            ' An unknown connection id or a failure at any later step falls through to the Catch
            ' and comes back to the client as a failed GuidResult.
            Dim rConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rConnection.UpdateMessageReceivedDate()
            If rConnection.MyriadDatabase Is Nothing Then
                ___BRDebug.Append("No DB open")
                Return New GuidResult(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoDatabaseOpenedText)
            End If

            ' An explicit station in params wins over the connection's own. For example, a
            ' StationId of Nothing with a connection station of 3 gives 3.
            Dim stationId = If(params.StationId, rConnection.StationId)

            ' A negative id means that no station is selected, either in params or on the
            ' connection.
            If stationId < 0 Then
                ___BRDebug.Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
                Return New GuidResult(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            End If

            ' The null-conditional chain treats a missing user, permission set or log permissions
            ' as not logged in, which also keeps the check below from dereferencing Nothing.
            If rConnection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in")
                Return New GuidResult(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            If Not rConnection.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely Then
                ___BRDebug.Append("Doesn't have CanMassEditLogRemotely permissions")
                Return New GuidResult(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToMassEditLogRemotelyByAddingANewHourText)
            End If

            ' Only one scheduling task may run per station. The guids of the existing tasks are
            ' returned so the client can tell which task is blocking it.
            Dim existingSchedulingTaskGuids = RemoteEditEngine.Current.TaskManager.GetExistingSchedulingTasks(stationId)
            If existingSchedulingTaskGuids.Any Then
                Return New GuidResult With {
                    .FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SchedulingIsAlreadyUnderwayText,
                    .RelatedGuids = existingSchedulingTaskGuids
                }
            End If

            '   create the task
            Dim task = Await CreateConnectionMyriadTaskAsync(Of MyriadTasks.UnScheduleMyriadTask)(rConnection, callbackId, True)

            '   add to task manager
            Dim result = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(task)

            ' If registration fails there is nothing to remove, so the result is passed straight
            ' back.
            If Not result.Result Then
                Return New GuidResult(result)
            End If

            'prepare the task
            result = Await task.PrepareTaskAsync(New MyriadTasks.UnScheduleMyriadTask.UnScheduleTaskParams() With {.USParams = params, .StationId = stationId}, RemoteEditEngine.Current.TaskManager)

            ' Preparation failed after registration, so the task is dropped from the manager
            ' before the failure is reported.
            If Not result.Result Then
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
                Return New GuidResult(result)
            End If

            ' The handler is attached before StartTask so that log-hour changes raised by the
            ' running task reach the edit engine.
            task.PlayoutLogHoursChangedEventDelegate = AddressOf RemoteEditEngine.Current.HandlePlayoutLogHoursChangedEventAsync

            ' StartTask is not awaited. On success the client gets the task guid, and progress
            ' comes later through the callbackId given when the task was created.
            result = task.StartTask()
            If result.Result Then
                Return New GuidResult(task.TaskGuid)
            End If

            ' If the start fails, the registered task is removed in the same way as a failed
            ' preparation.
            Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
            Return New GuidResult(result)
        Catch e As Exception
            ' The exception itself is wrapped in the result, so the client still gets a GuidResult
            ' rather than a hub error.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", e, True, False)
            Return New GuidResult(e)
        Finally
            ' This runs for every return inside the Try, so each call made after the params check
            ' logs its exit exactly once.
            ___BRDebug.ExitMethod2()
        End Try
    End Function
    
    ' ReSharper disable once MemberCanBePrivate.Global
    Public Async Function RemoveAdvertsFromLogByTask(params As IScheduleSr.RemoveAdvertsFromLogByTaskParams, callbackId As Integer) As Task(Of GuidResult) Implements IScheduleSr.RemoveAdvertsFromLogByTask
        ___BRDebug.EnterMethod2()
        If params Is Nothing Then
            ' As above, this return bypasses the Finally, so the exit is logged here.
            ___BRDebug.ExitMethod2(, "No params supplied")
            Return New GuidResult(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParamsSuppliedText)
        End If

        Try
            Dim rConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rConnection.UpdateMessageReceivedDate()
            If rConnection.MyriadDatabase Is Nothing Then
                ___BRDebug.Append("No DB open")
                Return New GuidResult(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoDatabaseOpenedText)
            End If

            ' This uses the same station fallback as the unschedule method: params first, then the
            ' connection's station.
            Dim stationId = If(params.StationId, rConnection.StationId)

            If stationId < 0 Then
                ___BRDebug.Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
                Return New GuidResult(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            End If

            If rConnection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in")
                Return New GuidResult(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            ' Removing adverts is gated by the same mass-edit permission and the same denial
            ' message as unscheduling.
            If Not rConnection.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely Then
                ___BRDebug.Append("Doesn't have CanMassEditLogRemotely permissions")
                Return New GuidResult(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToMassEditLogRemotelyByAddingANewHourText)
            End If

            ' Advert removal is also refused while any scheduling task exists for the station.
            Dim existingSchedulingTaskGuids = RemoteEditEngine.Current.TaskManager.GetExistingSchedulingTasks(stationId)
            If existingSchedulingTaskGuids.Any Then
                Return New GuidResult With {
                    .FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SchedulingIsAlreadyUnderwayText,
                    .RelatedGuids = existingSchedulingTaskGuids
                }
            End If

            '   create the task
            Dim task = Await CreateConnectionMyriadTaskAsync(Of MyriadTasks.RemoveAdvertsFromLogMyriadTask)(rConnection, callbackId, True)

            '   add to task manager
            Dim result = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(task)

            If Not result.Result Then
                Return New GuidResult(result)
            End If

            'prepare the task
            result = Await task.PrepareTaskAsync(New MyriadTasks.RemoveAdvertsFromLogMyriadTask.UnScheduleTaskParams() With {.RemoveParams = params, .StationId = stationId}, RemoteEditEngine.Current.TaskManager)

            ' This undoes the registration when preparation fails, mirroring the unschedule path.
            If Not result.Result Then
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
                Return New GuidResult(result)
            End If

            ' Unlike the unschedule path, no log-hours-changed handler is attached before
            ' starting.
            result = task.StartTask()
            If result.Result Then
                Return New GuidResult(task.TaskGuid)
            End If

            ' A failed start removes the task before the failure result is returned.
            Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
            Return New GuidResult(result)
        Catch e As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", e, True, False)
            Return New GuidResult(e)
        Finally
            ___BRDebug.ExitMethod2()
        End Try
    End Function


End Class
