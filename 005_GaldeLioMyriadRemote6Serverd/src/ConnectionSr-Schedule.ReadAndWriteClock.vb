' Exposes schedule-clock reading and writing as calls on a SignalR hub, for remote clients. Each
' read resolves the caller's remote connection from the SignalR connection id, records message
' activity, refuses the call if the station lacks remote schedule management, logs the request and
' then reads from that connection's schedule storage. Any exception, including a failed connection
' lookup, is returned inside the result rather than thrown to the client. The parameterised read
' can also recalculate item start times from station rules, and the write simply forwards to the
' flagged write with no flags.
Imports GaldeLio.Common6.Common6Utils
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Schedule.ImportExport
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Rules

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "----clocks--------------"

    ''' <summary>
    ''' Reads one clock and passes the caller's station and clock-in-clock expansion choices
    ''' straight to storage.
    ''' </summary>
    Async Function ReadClock(ByVal clockReference As Integer, ByVal attributesStationId As Integer, ByVal expandClockInClock As Boolean) As Task(Of GaldeLio.Common6.ObjectResult(Of Clock)) Implements GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.ReadClock
#If DEBUG Then
        ___BRDebug.EnterMethod2(DebugMode.general, "clockReference" & clockReference)
#End If
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            ' Activity is recorded before the permission check, so even a refused call counts as a
            ' received message.
            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.CanRemoteManageSchedule = False Then
#If DEBUG Then
                ___BRDebug.Append("Does not have Manage Schedule feature", DebugMode.general)
#End If
                ' A refusal is a normal result carrying a message with no clock, not an exception.
                Return New ObjectResult(Of Clock)(Nothing, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            remoteConnection.AddToLog(String.Format(DatabaseResources.ReadingClock0Text, clockReference), AppLogItemStruct.SourceTypeEnum.MyriadRemote, LoggingLevelEnum.debug)

            Return remoteConnection.MyriadDatabase.ScheduleStorage.ReadClock(clockReference, Nothing, attributesStationId, expandClockInClock, True)
        Catch ex As Exception
#If DEBUG Then
            ___BRDebug.ReportError(, "couldn't find connection", ex)
#End If
            Return New ObjectResult(Of Clock)(ex)
        Finally
#If DEBUG Then
            ___BRDebug.ExitMethod2(DebugMode.general)
#End If
        End Try
    End Function

    ''' <summary>
    ''' Does the same read as ReadClock, with options taken from a parameter object, plus optional
    ''' start-time population.
    ''' </summary>
    Async Function ReadClockWithParams(params As GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.ReadClockParams) As System.Threading.Tasks.Task(Of GaldeLio.Common6.ObjectResult(Of Clock)) Implements GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.ReadClockWithParams
        ' Checked before the debug entry, which reads params.ClockReference and would fail on
        ' Nothing.
        If params Is Nothing Then Return New ObjectResult(Of Clock)(Nothing, DatabaseResources.NoParametersSuppliedText)
#If DEBUG Then
        ___BRDebug.EnterMethod2(DebugMode.general, "clockReference" & params.ClockReference)
#End If
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            Dim scheduleDatabase = remoteConnection.MyriadDatabase.ScheduleStorage
            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.CanRemoteManageSchedule = False Then
#If DEBUG Then
                ___BRDebug.Append("Does not have Manage Schedule feature", DebugMode.general)
#End If
                Return New ObjectResult(Of Clock)(Nothing, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            remoteConnection.AddToLog(String.Format(DatabaseResources.ReadingClock0Text, params.ClockReference), AppLogItemStruct.SourceTypeEnum.MyriadRemote, LoggingLevelEnum.debug)

            Dim clockReturn = scheduleDatabase.ReadClock(params.ClockReference, Nothing, params.AttributesStationId, params.ExpandClockInClock, True)
            ' In VB a Nothing or empty message is not greater than "", so any non-empty failure
            ' message returns the read result unchanged.
            If clockReturn.FailOrExceptionMessage > "" Then Return clockReturn
            ' Start times are only computed when a clock came back and the caller asked for log
            ' item info.
            If clockReturn.Result IsNot Nothing AndAlso params.PopulateLogItemInfo = True Then
                Dim stationRules As StationRules
                ' The clock's own rules are used only when the override setting is on and the
                ' reference is positive. For example, an override with reference 0 falls back to
                ' the station default.
                If clockReturn.Result.Settings.OverrideStationRules AndAlso clockReturn.Result.StationRulesReference > 0 Then
                    stationRules = Await scheduleDatabase.ReadStationRulesAsync(clockReturn.Result.StationRulesReference, True)
                Else
                    stationRules = Await scheduleDatabase.ReadDefaultStationRulesAsync(clockReturn.Result.StationId, True)
                End If
                Dim criteria As New GaldeLio.MyriadDatabaseCore6.Schedule.Storage.AllItemTypeCategoryCriteria()
                ' The null-conditional chain leaves each criteria member as Nothing if no rules or
                ' settings were found.
                criteria.SongCategoryCriteria = stationRules?.Settings?.SongCategoryCriteria
                criteria.LinkCategoryCriteria = stationRules?.Settings?.LinkCategoryCriteria
                criteria.VirtualSongCategoryCriteria = stationRules?.Settings?.VirtualSongCategoryCategories
                Dim runningInfo = New Storage.UpdateClockRunningInfo
                ' The same clockReturn is returned after this call, so callers receive the clock
                ' that was passed for start-time updating.
                Await scheduleDatabase.UpdateClockItemsStartTimesAsync(clockReturn.Result, criteria, runningInfo)
            End If
            Return clockReturn
        Catch ex As Exception
#If DEBUG Then
            ___BRDebug.ReportError(, "couldn't find connection", ex)
#End If
            Return New ObjectResult(Of Clock)(ex)
        Finally
#If DEBUG Then
            ___BRDebug.ExitMethod2(DebugMode.general)
#End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates to WriteClockWithFlags, so both write entry points share one implementation.
    ''' </summary>
    Async Function WriteClock(jClock As Newtonsoft.Json.Linq.JObject) As Task(Of GaldeLio.Common6.IntegerResult) Implements GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.WriteClock
        Return Await WriteClockWithFlags(jClock, Storage.WriteFlags.None)
    End Function

#End Region


End Class
