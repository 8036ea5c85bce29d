Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core.MyriadDelivery
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json.Linq

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements Core.News.INewsSr
    Implements MyriadNewsDatabaseCore6.INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements MyriadPlayoutCore6.IStationSr
    Implements MyriadTasks.ITasksSr
    Implements IConnectionSr
    Implements MyriadPlayoutCore6.Connections.RES.IDirectorySr
    Implements IImporterGroupsSr
    Implements MyriadPlayoutCore6.Connections.RES.ILogSr
    Implements MyriadPlayoutCore6.Connections.RES.IMediaSr
    Implements MyriadPlayoutCore6.Connections.RES.IScheduleSr
    Implements ISecuritySr

#Region "Schedule Requests"
    ''' <summary>
    ''' Writes clock values.
    ''' </summary>
    Public Async Function WriteClockWithFlags(jClock As JObject, flags As Storage.WriteFlags) As Task(Of IntegerResult) Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.WriteClockWithFlags
#If DebugMode Then
        Const DoTrace As DebugMode = DebugMode.Trace
        BRDebug.EnterMethod(DoTrace)
#End If
        ' Any exception below, including the NullReferenceException raised when the session lookup
        ' returns Nothing and the With block touches it, is caught and returned as a zero
        ' IntegerResult carrying the exception instead of being thrown to the SignalR caller.
        Try

            ' The clock is parsed from the JSON payload before any connection or permission check,
            ' so a payload that yields Nothing is rejected even for callers who are not logged in.
            Dim clock = GetClockFromJObject(jClock)

            If clock Is Nothing Then
#If DebugMode Then
                BRDebug.ExitMethod(DoTrace, "No Clock")
#End If
                Return New IntegerResult(0, My.Resources.PlayoutStringResources.NoClockSuppliedText)
            End If

            Dim msg = "ClockReference" & clock?.ClockReference & ""
#If DebugMode Then
            BRDebug.Append(DoTrace, msg)
#End If

            ' The session state is looked up by the SignalR connection id, so every check below
            ' applies to the connection that sent this request.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With connection
                ' The receipt time is recorded before the checks, so rejected requests still count
                ' as activity on the connection.
                .UpdateMessageReceivedDate()
                ' Checks run in a fixed order: the station feature, then login, then the
                ' clock-edit permission. The first check that fails returns a zero result with its
                ' localised message.
                If Not .CanRemoteManageSchedule Then
                    msg = "Does not have Manage Schedule feature"
#If DebugMode Then
                    BRDebug.Append(msg, DoTrace)
#End If
                    Return New IntegerResult(0, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
                End If

                ' A missing user, permission set or Log permission object is treated as not logged
                ' in. Passing this check is what lets the next check dereference MyriadPermissions
                ' without null-conditionals.
                If .MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                    msg = "Not logged in"
#If DebugMode Then
                    BRDebug.Append(msg, DoTrace)
#End If
                    Return New IntegerResult(0, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditScheduleClocks Then
                    msg = "Doesn't have CanEditScheduleClocks permissions"
#If DebugMode Then
                    BRDebug.Append(msg, DoTrace)
#End If
                    Return New IntegerResult(0, My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditClocksText)
                End If

                ' Only a clock whose reference equals Nothing (the type's default value) is
                ' counted against the subscription limit, so edits to existing clocks skip the
                ' count. A MaxClockCount of Nothing means no limit.
                If clock.ClockReference = Nothing AndAlso .MaxClockCount IsNot Nothing Then

                    Dim count = Await .MyriadDatabase.ScheduleStorage.ReadNumberEnabledScheduledElementsAsync(Storage.ScheduleElementTypeEnum.Clock, .StationId)

                    ' Example: with MaxClockCount 10 and 10 enabled clocks stored, the write is
                    ' refused, while 9 lets it through. A count result of Nothing or a count of 0
                    ' never blocks, so even a limit of 0 allows the first clock.
                    If count IsNot Nothing AndAlso count.Result > 0 AndAlso count.Result >= .MaxClockCount.Value Then
                        msg = "Reached Max Clocks"
#If DebugMode Then
                        BRDebug.Append(msg, DoTrace)
#End If

                        Return New IntegerResult(0, String.Format(My.Resources.PlayoutStringResources.ReachedMaxClocksSubscriptionAllowsCannotMakeAnyChangesText, .MaxClockCount.Value))
                    End If
                End If

                ' The log entry is written before the database write, so it appears even when
                ' WriteClock fails.
                .AddToLog(String.Format(My.Resources.PlayoutStringResources.WritingClockValueText, clock.ClockReference, clock.ClockName), AppLogItemStruct.SourceTypeEnum.General, LoggingLevelEnum.Medium)

                ' Unlike the count read above, the write is a synchronous call. Its result object
                ' decides which IntegerResult is returned below.
                Dim wResult = .MyriadDatabase.ScheduleStorage.WriteClock(clock, flags) 'make sure clockname saved with reference

                ' Replication clients stamp the station's last schedule replication time with the
                ' current UTC time whether or not the write succeeded. The settings are fetched by
                ' clock.StationId, and a missing database or settings object skips the stamp.
                If connection.IsReplicationClient Then
                    connection.MyriadDatabase?.GetStationSettings(clock.StationId, True)?.SetLastScheduleReplicationDate(Date.UtcNow)
                End If

                ' On success the result carries clock.ClockReference as read after WriteClock
                ' returns. If the write failed or wResult is Nothing, the write result itself is
                ' wrapped so its outcome reaches the caller.
                If wResult?.Result Then
                    Return New IntegerResult(clock.ClockReference)
                Else
                    Return New IntegerResult(wResult)
                End If
            End With

        Catch ex As Exception
            BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            Return New IntegerResult(0, ex)
        Finally
#If DebugMode Then
            BRDebug.ExitMethod(DoTrace)
#End If
        End Try
    End Function


    ''' <summary>
    ''' Deletes one clock after the same feature, login and clock-edit checks as
    ''' WriteClockWithFlags. Every failure, including exceptions, comes back as a False
    ''' BooleanResult rather than an error.
    ''' </summary>
    Public Async Function DeleteClock(stationId As Integer, clockReference As Integer) As Task(Of BooleanResult) Implements MyriadPlayoutCore6.Connections.RES.IScheduleSr.DeleteClock
#If DebugMode Then
        Const DoTrace As DebugMode = DebugMode.Trace
        BRDebug.EnterMethod(DoTrace, $"stationId: {stationId}, clockReference" & clockReference & "")
#End If
        Try

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With connection
                .UpdateMessageReceivedDate()
                ' A negative stationId selects the caller's own station. Zero and positive values
                ' are used as given.
                If stationId < 0 Then stationId = .StationId

                Dim msg As String

                ' These are the same three checks in the same order as in WriteClockWithFlags, but
                ' deletion has no clock-count limit.
                If Not .CanRemoteManageSchedule Then
                    msg = "Does not have Manage Schedule feature"
#If DebugMode Then
                    BRDebug.Append(msg, DoTrace)
#End If
                    Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
                End If

                If .MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                    msg = "Not logged in"
#If DebugMode Then
                    BRDebug.Append(msg, DoTrace)
#End If
                    Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                End If

                If Not .MyriadUser.MyriadPermissions.General.CanEditScheduleClocks Then
                    msg = "Doesn't have CanEditScheduleClocks permissions"
#If DebugMode Then
                    BRDebug.Append(msg, DoTrace)
#End If
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditClocksText)
                End If

                .AddToLog(String.Format(My.Resources.PlayoutStringResources.DeletingClockValueText, clockReference), AppLogItemStruct.SourceTypeEnum.General, LoggingLevelEnum.Medium)

                ' The database result is wrapped unchanged into the BooleanResult returned at the
                ' end.
                Dim res = Await .MyriadDatabase.ScheduleStorage.DeleteClockAsync(stationId, clockReference, True)

                ' The replication stamp uses stationId after any substitution above, and is set
                ' regardless of whether the delete succeeded.
                If connection.IsReplicationClient Then
                    connection.MyriadDatabase?.GetStationSettings(stationId, True)?.SetLastScheduleReplicationDate(Date.UtcNow)
                End If

                Return New BooleanResult(res)
            End With

        Catch ex As Exception
            BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            Return New BooleanResult(False, ex)
        Finally
#If DebugMode Then
            BRDebug.ExitMethod(DoTrace)
#End If
        End Try
    End Function

#End Region

#Region "News Database"
    ''' <summary>
    ''' Reads one news bulletin by reference for the calling connection.
    ''' </summary>
    Public Async Function ReadNewsBulletin(reference As Integer) As Task(Of ObjectResult(Of News.Bulletins.Bulletin)) Implements MyriadNewsDatabaseCore6.INewsSr6.ReadNewsBulletin
#If DebugMode Then
        Const DoTrace As DebugMode = DebugMode.Trace
        BRDebug.EnterMethod(DoTrace)
#End If
        Try

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With connection
                .UpdateMessageReceivedDate()

                Dim msg As String

                ' Unlike the schedule methods, this read checks only the news feature and that a
                ' news database is open. No login or permission check is made here.
                If Not .CanRemoteAccessMyriadNews Then
                    msg = "Does not have Myriad News feature"
#If DebugMode Then
                    BRDebug.Append(msg, DoTrace)
#End If
                    Return New ObjectResult(Of News.Bulletins.Bulletin)(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
                End If

                If .MyriadNewsDatabase Is Nothing Then
                    Return New ObjectResult(Of News.Bulletins.Bulletin)(Nothing, My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
                End If

                ' The news database's own result object is returned directly, so its bulletin and
                ' any error text pass through unchanged.
                Return Await .MyriadNewsDatabase.ReadBulletinAsync(reference)
            End With

        Catch ex As Exception
            ' An exception yields a result with no bulletin, built from the exception, instead of
            ' being thrown to the caller.
            BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of News.Bulletins.Bulletin)(ex)
        Finally
#If DebugMode Then
            BRDebug.ExitMethod(DoTrace)
#End If
        End Try
    End Function

#End Region


End Class
