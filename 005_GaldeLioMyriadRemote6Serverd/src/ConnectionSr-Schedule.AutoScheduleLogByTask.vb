' Validates a remote request to auto-schedule a station's log over a span of hours, then hands the
' work to a background AutoScheduleMyriadTask held by the remote edit engine's task manager. The
' request is read from a JObject and checked against the caller's connection, login, permissions
' and a day limit. It can also be given an ordered list of station exports read from the database.
' The task is added to the task manager, prepared, given its playout log delegates and then
' started, and it is removed again if preparing or starting fails. The caller gets the task's Guid
' on success, or a GuidResult carrying a failure message.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.IlmParamsWCF
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.Scheduling
Imports GaldeLio.MyriadDatabaseCore6.Scheduling.ScheduleLogParams
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.UserOutputDevices.ExportFormatSettings
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRESShared6.SignalR
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Serverd.RemoteEditEngine
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadCoreGrpc6
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    Public Async Function AutoScheduleLogByTask(jParams As JObject, callbackId As Integer) As Task(Of GuidResult) Implements IScheduleSr.AutoScheduleLogByTask
        ___BRDebug.EnterMethod2(DebugMode.Debug, "")
        ' This check sits outside the Try, so the Finally never runs here and the exit has to be
        ' logged by hand before returning.
        If jParams Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, "No params supplied")
            Return New GuidResult(Nothing, DatabaseResources.NoParamsSuppliedText)
        End If

        Try
            Dim schedParams = GetItemFromJObject(Of IScheduleSr.AutoScheduleLogByTaskParams)(jParams)
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' A station in the params wins. When it is Nothing, the connection's current station
            ' is used, and a negative ID is then treated as no station selected.
            Dim stationId As Integer = If(schedParams.StationId, connection.StationId)

            If connection.MyriadDatabase Is Nothing Then
                ___BRDebug.Append("No DB open", DebugMode.Debug)
                Return New GuidResult(Nothing, PlayoutStringResources.NoDatabaseOpenedText)
            ElseIf stationId < 0 Then
                ___BRDebug.Append(DatabaseResources.NoStationSelectedText, DebugMode.Debug)
                Return New GuidResult(Nothing, DatabaseResources.NoStationSelectedText)
            ElseIf connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Debug)
                Return New GuidResult(Nothing, GeneralResources.NotLoggedInText)
            ElseIf connection.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely = False Then
                ___BRDebug.Append("Doesn't have CanMassEditLogRemotely permissions", DebugMode.Debug)
                Return New GuidResult(Nothing, PlayoutStringResources.NoPermissionsToMassEditLogRemotelyByAddingANewHourText)
            End If

            ' The limit is 14 days when Azure storage is connected and 31 days otherwise.
            Dim ssMax As Integer = If(AzureStorage.IsConnected, 14, 31)

            Dim totalDays As TimeSpan = schedParams.LastHourUtc - schedParams.FirstHourUtc
            ' One hour is taken off the span, which is then rounded down to whole seconds. For
            ' example, a range from 1 Jan 00:00 to 15 Jan 01:00 gives 14 days 1 hour, which
            ' becomes 14 days and is not over the 14-day Azure limit. A range ending at 15 Jan
            ' 02:00 gives 14 days 1 hour and is rejected.
            Dim daysToSchedule = ModGeneral.RoundDownToSecond(totalDays.Subtract(TimeSpan.FromHours(1)))

            If daysToSchedule.TotalDays > ssMax Then

                Dim s As String = String.Format(PlayoutStringResources.RejectedSchedulingValueDaysMoreThanLimitOfValueDaysText, daysToSchedule, ssMax)
                connection.AddToLog(s, AppLogItemStruct.SourceTypeEnum.Erinyes, LoggingLevelEnum.Error)
                ___BRDebug.Append(s, DebugMode.Debug)
                Return New GuidResult(Nothing, String.Format(PlayoutStringResources.CannotScheduleMoreThanValueDaysAtOnceSplitSchedulingText, ssMax))

            End If

            ' Only one scheduling run per station is allowed. The Guids of the running tasks are
            ' returned in RelatedGuids, so the caller can refer to them.
            Dim existingTasks = RemoteEditEngine.Current.TaskManager.GetExistingSchedulingTasks(stationId)
            If existingTasks.Any Then
                Return New GuidResult() With {
                        .FailMessage = PlayoutStringResources.SchedulingIsAlreadyUnderwayText,
                        .RelatedGuids = existingTasks
                        }
            End If

            Dim enablerCode = Await connection.MyriadDatabase.ReadStationEnablerCodeAsync(stationId, False, False, True)

            ' SchedulePlus is nullable, so a missing enabler code or a Nothing value counts as
            ' false. If the entitlement check fails, sending to station exports is switched off
            ' and scheduling carries on without it.
            If enablerCode?.SchedulePlus AndAlso schedParams.SendToStationExports Then
                'We need to see if the Station Exports are enabled at current

                Dim stationExportResult = Await connection.MyriadDatabase.CheckStationExportFormatsEntitlementsAsync(stationId)

                If CommonMethods.IsSuccess(stationExportResult) = False Then
                    'Our station export format setting has to be turned off
                    schedParams.SendToStationExports = False
                End If
            End If

            ' The order list follows the order of StationExportReferences, not the order of the
            ' database list. References with no match in the database list are skipped, as are all
            ' of them if the read returns no result. An empty reference list leaves an empty list
            ' rather than Nothing.
            If schedParams.StationExportReferences IsNot Nothing AndAlso schedParams.SendToStationExports Then
                'We are going to make implicit here that the station exports are going to be sent in order in which they are read from the database. This may mean that you might want to move an export into a different order.
                schedParams.SendToStationExportsOrder = New List(Of StationExportsDisplayTask)
                If schedParams.StationExportReferences.Any Then
                    Dim stationExportList = Await connection.MyriadDatabase.ReadStationExportsAsync(stationId, True)
                    Dim list = stationExportList?.Result
                    For Each stationExportId In schedParams.StationExportReferences
                        Dim ses = list?.FirstOrDefault(Function(lf) lf.Guid = stationExportId)
                        If ses IsNot Nothing Then
                            schedParams.SendToStationExportsOrder.Add(New StationExportsDisplayTask() With {.IsActive = True, .Settings = ses})
                        End If
                    Next
                End If
            End If

            Dim asTask = Await CreateConnectionMyriadTaskAsync(Of AutoScheduleMyriadTask)(connection, callbackId, True)

            ' The task is registered before it is prepared. If adding fails, there is nothing to
            ' undo.
            Dim result = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(asTask)
            If Not result.Result Then
                Return New GuidResult(result)
            End If

            Dim schedParamsTask As New AutoScheduleMyriadTask.AutoScheduleTaskParams() With {
                    .ASParams = schedParams,
                    .StationId = stationId
                    }

            result = Await asTask.PrepareTaskAsync(schedParamsTask, RemoteEditEngine.Current.TaskManager)
            If Not result.Result Then
                ' A failed preparation removes the task so it does not stay registered with the
                ' task manager.
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(asTask.TaskGuid)
                Return New GuidResult(result)
            End If

            ' The delegates are set after preparation and before StartTask. They route the task's
            ' playout log changes to the remote edit engine's handlers.
            asTask.PlayoutLogItemChangedEventDelegate = AddressOf RemoteEditEngine.Current.HandlePlayoutLogItemChangedEventAsync
            asTask.PlayoutLogHoursChangedEventDelegate = AddressOf RemoteEditEngine.Current.HandlePlayoutLogHoursChangedEventAsync
            asTask.PlayoutLogHourStartTimesUpdatedDelegate = AddressOf RemoteEditEngine.Current.HandlePlayoutLogHourStartTimesUpdatedAsync

            ' StartTask is called synchronously. On failure the task is removed, the same way as a
            ' failed preparation.
            result = asTask.StartTask()
            If result.Result Then
                Return New GuidResult(asTask.TaskGuid)
            Else
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(asTask.TaskGuid)
                Return New GuidResult(result)
            End If

        Catch ex As Exception
            ' Any exception, including one from reading the params or finding the connection,
            ' becomes a failed GuidResult. The Finally logs the exit for every path inside the
            ' Try.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New GuidResult(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Debug, "")
        End Try

    End Function

End Class
