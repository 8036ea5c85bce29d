Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Storage
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr, ISessionSr
    Implements IImporterGroupsSr, ICredentialsSr, IStationSr
    Implements ISecuritySr
    Implements IDatabaseSr
    Implements INewsSr6
    Implements IVoiceTracksSr, IFavouritesSr, Core.News.INewsSr, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ITasksSr, IDirectorySr, ILogSr, IMediaSr, IScheduleSr

#Region "Schedule"

    ''' <summary>
    ''' Starts a background ad-scheduling task for one station and returns its guid, or Guid.Empty
    ''' with a message when a check fails. The task is registered with the task manager before it is
    ''' prepared and started, and it is removed again if either step fails, so a failed request does
    ''' not leave a task registered.
    ''' </summary>
    Public Async Function ScheduleAdvertsByTask(params As ScheduleAdvertsByTaskParams, callbackId As Integer) As Task(Of GuidResult) Implements IScheduleSr.ScheduleAdvertsByTask
        EnterMethod2(DebugMode.Remote, "")
        ' Checked before the Try because the date widening below reads params, and this early
        ' return has its own ExitMethod2 since the Finally does not cover it.
        If params Is Nothing Then
            ExitMethod2(DebugMode.Remote, "No params supplied")
            Return New GuidResult(Guid.Empty, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParamsSuppliedText)
        End If

        ' Widens the range to whole server-local days. For example, at UTC+1 a FirstHourUtc of
        ' 10:30 UTC is 11:30 local, which becomes 00:00 local, or 23:00 UTC on the previous day. A
        ' LastHourUtc of 10:30 UTC becomes 23:59:59 local, or 22:59:59 UTC on the same day.
        params.FirstHourUtc = params.FirstHourUtc.ToLocalTime.Date.ToUniversalTime
        params.LastHourUtc = params.LastHourUtc.ToLocalTime.Date.AddDays(1).AddSeconds(-1).ToUniversalTime

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' A missing database gives a failure message here, before any station, licence or
            ' permission check.
            If connection.MyriadDatabase Is Nothing Then
                Append("No DB open", DebugMode.Remote, DebugIndent.None)
                Return New GuidResult(Guid.Empty, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoDatabaseOpenedText)
            End If

            ' A negative id falls back to the connection's station. If that is also negative,
            ' there is no further fallback and the request is refused.
            If params.StationId < 0 Then params.StationId = connection.StationId
            If params.StationId < 0 Then
                Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText, DebugMode.Remote, DebugIndent.None)
                Return New GuidResult(Guid.Empty, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            End If

            If Not connection.CanRemoteManageSchedule Then
                Append("Does not have Manage Schedule feature", DebugMode.Remote, DebugIndent.None)
                Return New GuidResult(Guid.Empty, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            ' A missing user, permission set or Log section is reported as not logged in, which
            ' also lets the next check read Log without null guards.
            If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Append("Not logged in", DebugMode.Remote, DebugIndent.None)
                Return New GuidResult(Guid.Empty, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            If Not connection.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely Then
                Append("Doesn't have CanMassEditLogRemotely permissions", DebugMode.Remote, DebugIndent.None)
                Return New GuidResult(Guid.Empty, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHavePermissionsToMassEditLogRemotelyBySchedulingAdvertsText)
            End If

            ' Only one scheduling run per station is allowed. The guids of the tasks already
            ' running go back with the failure so the client can find them.
            Dim guids = RemoteEditEngine.Current.TaskManager.GetExistingSchedulingTasks(params.StationId)
            If guids.Any Then
                Return New GuidResult With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SchedulingIsAlreadyUnderwayText, .RelatedGuids = guids}
            End If

            ' The task is tied to this connection and to the caller's callbackId.
            Dim task = Await CreateConnectionMyriadTaskAsync(Of ScheduleAdvertsMyriadTask)(connection, callbackId, True)

            ' If the task manager will not accept the task, its failed result is converted and
            ' returned, and nothing needs removing.
            Dim ret = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(task)
            If Not ret.Result Then Return New GuidResult(ret)

            ' Preparation receives the params after their dates have been widened above.
            ret = Await task.PrepareTaskAsync(params, RemoteEditEngine.Current.TaskManager)
            If Not ret.Result Then
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
                Return New GuidResult(ret)
            End If

            ' StartTask is called without Await. On failure the task is removed, in the same way
            ' as a failed preparation.
            ret = task.StartTask()
            If ret.Result Then
                Return New GuidResult(task.TaskGuid)
            Else
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
                Return New GuidResult(ret)
            End If

        Catch ex As Exception
            ' Any exception, including a missing connection, comes back as a wrapped result. A
            ' task already added is not removed on this path.
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New GuidResult(ex)
        Finally
            ExitMethod2(DebugMode.Remote, "")
        End Try
    End Function


    ''' <summary>
    ''' Reads the schedule elements of one type for a station. The directory database is passed
    ''' through to the storage read.
    ''' </summary>
    Public Async Function ReadScheduleElements(scheduleElementType As ScheduleElementTypeEnum, stationId As Integer, includeDeletedItems As Boolean) As Task(Of ObjectResult(Of List(Of IScheduleElement))) Implements IScheduleSr.ReadScheduleElements
        EnterMethod2(DebugMode.Remote, "stationId" & stationId)
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            ' Only the connection's station is used as a fallback, and the log entry shows the
            ' resolved id.
            If stationId < 0 Then stationId = connection.StationId
            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingScheduleElementsValueText, stationId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Playout, LoggingLevelEnum.Information)
            Dim result = Await connection.MyriadDatabase.ScheduleStorage.ReadScheduleElementsAsync(scheduleElementType, stationId, includeDeletedItems, connection.DirectoryDatabase, True)
            Return New ObjectResult(Of List(Of IScheduleElement))(result)

        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of IScheduleElement))(ex)
        Finally
            ExitMethod2(DebugMode.Remote, "")
        End Try
    End Function


    ''' <summary>
    ''' Builds a new clock for the station through the storage after the licence check. Without an
    ''' open database, the storage access throws and the Catch returns the exception as the result.
    ''' </summary>
    Public Async Function GetNewClock(stationId As Integer) As Task(Of ObjectResult(Of Clock)) Implements IScheduleSr.GetNewClock
        EnterMethod2(DebugMode.Remote, "stationId" & stationId)
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            If stationId < 0 Then stationId = connection.StationId
            ' The station fallback comes first, but only the licence check decides whether the
            ' clock is built.
            If Not connection.CanRemoteManageSchedule Then
                Append("Does not have Manage Schedule feature", DebugMode.Remote, DebugIndent.None)
                Return New ObjectResult(Of Clock)(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            Dim result = connection.MyriadDatabase.ScheduleStorage.GetNewClock(stationId)
            Return New ObjectResult(Of Clock)(result)

        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of Clock)(ex)
        Finally
            ExitMethod2(DebugMode.Remote, "")
        End Try
    End Function


#End Region


End Class
