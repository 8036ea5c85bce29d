Option Strict On
Option Explicit On

Imports GaldeLio.Common6
Imports GaldeLio.Common6.ServerTypes

Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Composition
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Storage

Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks.Schedule
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

Imports Newtonsoft

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

    ' ******************************************************
    'Clock Assignment Sets
    ' ******************************************************

    Public Async Function SetClockAssignmentSetAsDefault(stationId As Integer, setReference As Integer) As Task(Of BooleanResult) Implements IScheduleSr.SetClockAssignmentSetAsDefault
        ' Checks run in order: the remote schedule management feature, then login, then the
        ' clock-edit permission. Each failure returns a False result with a message before
        ' anything is written. Any exception, including a failed connection lookup, goes to the
        ' catch.
        _DebugMode.EnterMethod($"stationId: {stationId}, setReference: {setReference}")

        Try
            Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            If (conn.CanRemoteManageSchedule = False) Then
                _DebugMode.Append("Does not have Manage Schedule feature")
                Return New BooleanResult(success:=False, customErrorMessage:=My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            ' A negative stationId means the caller's current station, so -1 on a connection whose
            ' station is 3 sets the default for station 3. Here the fallback runs after the
            ' feature check.
            If (stationId < 0) Then stationId = conn.StationId

            If (conn.MyriadUser?.MyriadPermissions?.Log Is Nothing) Then
                _DebugMode.Append("Not logged in")
                Return New BooleanResult(success:=False, customErrorMessage:=My.Resources.GeneralResources.NotLoggedInText)
            End If

            ' The login check above proves that MyriadUser and MyriadPermissions are present,
            ' which is why they are read here without ?.
            If (conn.MyriadUser.MyriadPermissions.General.CanEditScheduleClocks = False) Then
                _DebugMode.Append("Doesn't have CanEditScheduleClocks permissions")
                Return New BooleanResult(success:=False, customErrorMessage:=My.Resources.PlayoutStringResources.NoPermissionsToAssignClocksText)
            End If


            ' The action is logged against the web connection before the storage call, so it is
            ' recorded even if that call then fails.
            conn.AddToLog(String.Format(My.Resources.PlayoutStringResources.SettingClockAssignmentSetValueAsDefaultText, setReference), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.WebConnection)

            ' The storage result is wrapped in a new BooleanResult rather than returned as it is.
            Return New BooleanResult(Await conn.MyriadDatabase.ScheduleStorage.SetClockAssignmentSetAsDefaultAsync(stationId, setReference))
        Catch error1 As Exception
            ' The value ReportError returns is passed straight into the result, where the delete
            ' and restore methods pass False explicitly.
            Return New BooleanResult(_DebugMode.ReportError(customMessage:="couldn't find connection", exceptionObject:=error1), error1)
        Finally
            _DebugMode.ExitMethod()
        End Try
    End Function


    Public Async Function DeleteClockAssignmentSet(stationId As Integer, setReference As Integer) As Task(Of BooleanResult) Implements IScheduleSr.DeleteClockAssignmentSet
        ' Runs the same checks as SetClockAssignmentSetAsDefault, then deletes the set, then
        ' stamps the replication date when the connection is a replication client.
        _DebugMode.EnterMethod($"stationId: {stationId}, setReference" & setReference)

        Try
            ' failedConn and conn hold the same connection object. The checks read conn and the
            ' replication step reads failedConn.
            Dim failedConn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            Dim conn As RemoteConnection = failedConn
            conn.UpdateMessageReceivedDate()

            ' Unlike SetClockAssignmentSetAsDefault, the station fallback runs before the feature
            ' check here. No check reads stationId, so the order changes nothing about which
            ' checks pass.
            If (stationId < 0) Then stationId = conn.StationId

            If (conn.CanRemoteManageSchedule = False) Then
                _DebugMode.Append("Does not have Manage Schedule feature")
                Return New BooleanResult(success:=False, customErrorMessage:=My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            If (conn.MyriadUser?.MyriadPermissions?.Log Is Nothing) Then
                _DebugMode.Append("Not logged in")
                Return New BooleanResult(success:=False, customErrorMessage:=My.Resources.GeneralResources.NotLoggedInText)
            End If

            If (conn.MyriadUser.MyriadPermissions.General.CanEditScheduleClocks = False) Then
                _DebugMode.Append("Doesn't have CanEditScheduleClocks permissions")
                ' This failure uses the edit-clocks message, while SetClockAssignmentSetAsDefault
                ' reports the assign-clocks message for the same permission.
                Return New BooleanResult(success:=False, customErrorMessage:=My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditClocksText)
            End If

            conn.AddToLog(String.Format(My.Resources.PlayoutStringResources.DeletingClockAssignmentSetValueText, setReference), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.WebConnection)

            Dim res As BooleanResult = Await conn.MyriadDatabase.ScheduleStorage.DeleteClockAssignmentSetAsync(stationId, setReference)

            'Replication Client - this change won't have been marked for replication
            If failedConn.IsReplicationClient Then
                ' Sets the station's last schedule replication date to the current UTC time. The
                ' ?. chain skips this without error when the database or the station settings are
                ' Nothing. It runs whatever res reports.
                failedConn.MyriadDatabase?.GetStationSettings(stationId:=stationId)?.SetLastScheduleReplicationDate(replicationDateUtc:=Date.UtcNow)
            End If

            ' The storage result is returned as it is, not wrapped.
            Return res

        Catch error1 As Exception
            _DebugMode.ReportError(customMessage:="couldn't find connection", exceptionObject:=error1)
            Return New BooleanResult(success:=False, exceptionObject:=error1)
        Finally
            _DebugMode.ExitMethod()
        End Try
    End Function


    Public Async Function RestoreClockAssignmentSet(stationId As Integer, setReference As Integer) As Task(Of BooleanResult) Implements IScheduleSr.RestoreClockAssignmentSet
        ' Follows the same steps and checks as DeleteClockAssignmentSet, but restores the set
        ' through RestoreScheduleElementAsync instead of deleting it.
        _DebugMode.EnterMethod($"stationId: {stationId}, setReference" & setReference)

        Try
            Dim failedConn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            Dim conn As RemoteConnection = failedConn
            conn.UpdateMessageReceivedDate()


            If (stationId < 0) Then stationId = conn.StationId

            If (conn.CanRemoteManageSchedule = False) Then
                _DebugMode.Append("Does not have Manage Schedule feature")
                Return New BooleanResult(success:=False, customErrorMessage:=My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            If (conn.MyriadUser?.MyriadPermissions?.Log Is Nothing) Then
                _DebugMode.Append("Not logged in")
                Return New BooleanResult(success:=False, customErrorMessage:=My.Resources.GeneralResources.NotLoggedInText)
            End If

            If (conn.MyriadUser.MyriadPermissions.General.CanEditScheduleClocks = False) Then
                _DebugMode.Append("Doesn't have CanEditScheduleClocks permissions")
                Return New BooleanResult(success:=False, customErrorMessage:=My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditClocksText)
            End If

            conn.AddToLog(String.Format(My.Resources.PlayoutStringResources.DeletingClockAssignmentSetValueText, setReference), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.WebConnection)

            ' The element type tells the shared restore call which kind of schedule element
            ' setReference refers to.
            Dim res As BooleanResult = Await conn.MyriadDatabase.ScheduleStorage.RestoreScheduleElementAsync(stationId, ScheduleElementTypeEnum.ClockAssignmentSet, setReference)

            'Replication Client - this change won't have been marked for replication
            If failedConn.IsReplicationClient Then
                ' As in DeleteClockAssignmentSet, the replication date is stamped with the current
                ' UTC time whatever res reports. It is skipped when the database or the station
                ' settings are Nothing.
                failedConn.MyriadDatabase?.GetStationSettings(stationId:=stationId)?.SetLastScheduleReplicationDate(replicationDateUtc:=Date.UtcNow)
            End If

            Return res

        Catch error1 As Exception
            _DebugMode.ReportError(customMessage:="couldn't find connection", exceptionObject:=error1)
            Return New BooleanResult(success:=False, exceptionObject:=error1)
        Finally
            _DebugMode.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Read a list of the items of a particular type that have been created / or modified since a specified date
    ''' </summary>
    Public Async Function ReadScheduleItemsModifiedSince(stationId As Integer, itemType As GaldeLio.MyriadDatabaseCore6.Schedule.IScheduleElement.ScheduleElementType, modifiedSinceUtc As Date?) As Task(Of ObjectResult(Of List(Of ScheduleItemsModifiedSinceResult))) Implements IScheduleSr.ReadScheduleItemsModifiedSince
        ' Only the remote schedule management feature is checked before reading, with no login or
        ' permission check. A Nothing modifiedSinceUtc is passed through to storage unchanged.
        _DebugMode.EnterMethod($"stationId:{stationId}, itemType:{itemType}, modifiedSinceUtc: {modifiedSinceUtc}")

        Try
            Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            If (conn.CanRemoteManageSchedule = False) Then
                _DebugMode.Append("Does not have Manage Schedule feature")
                Return New ObjectResult(Of List(Of ScheduleItemsModifiedSinceResult))(Nothing, customErrorMessage:=My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            ' This read is logged at Basic level, while the edit methods pass no level.
            conn.AddToLog(String.Format(My.Resources.PlayoutStringResources.ReadingListOfValueItemsModifiedText, itemType), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.WebConnection,
                          level:=LoggingLevelEnum.Basic)

            ' The station fallback comes after logging, so the log line holds only the item type.
            If (stationId < 0) Then stationId = conn.StationId

            ' The storage result is returned directly, without being rewrapped.
            Return Await conn.MyriadDatabase.ScheduleStorage.ReadItemsModifiedSinceAsync(stationId:=stationId, itemType:=itemType, modifiedSinceUtc:=modifiedSinceUtc)

        Catch error1 As Exception
            ' A failed connection lookup or a failed storage call ends here and is reported with
            ' the connection-lookup text.
            Return New ObjectResult(Of List(Of ScheduleItemsModifiedSinceResult))(_DebugMode.ReportError(customMessage:="couldn't find connection", exceptionObject:=error1), error1)
        Finally
            _DebugMode.ExitMethod()
        End Try
    End Function


End Class
