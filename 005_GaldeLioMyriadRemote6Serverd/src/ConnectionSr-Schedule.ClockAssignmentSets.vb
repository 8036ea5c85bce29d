' Exposes SignalR hub methods that let a remote client recalculate the start times of a clock's
' items and read a station's clock assignment sets. Each method finds the caller's
' RemoteConnection from the SignalR connection id, stamps its last-message time, checks that it
' may manage the schedule, then hands the work to the connection's ScheduleStorage. The outcome is
' wrapped in a result object. Exceptions thrown inside the Try blocks are caught and returned in
' that result rather than raised to the client, and each Finally logs method exit.
Imports System.Threading.Tasks
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.MusicCD
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.AudioPool.CartCluster
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Newtonsoft.Json
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct

''' <summary>Partial class for methods for Hub class for client/server interaction.</summary>
Partial Public Class ConnectionSr : Inherits Hub(Of ICallbackSr) : Implements IScheduleSr


#Region "IScheduleSr"
    ''' <summary>
    ''' Converts the client's JSON clock into a Clock and passes it to storage, which returns a
    ''' TimeSpan. It then reports that TimeSpan along with one LineInfo per clock item.
    ''' </summary>
    Public Async Function UpdateClockItemsStartTimes(jClock As JObject, defaultStationRulesCriteria As Storage.AllItemTypeCategoryCriteria, runningStartTime As TimeSpan, iterationNumber As Integer) As Task(Of IScheduleSr.UpdateClockItemsStartTimesResult) Implements IScheduleSr.UpdateClockItemsStartTimes
        Const sourceMethodName = "UpdateClockItemsStartTimes"
        ___BRDebug.EnterMethod2(DebugMode.Detailed, "", sourceMethodName)
        Try
            Dim item As Clock = GetClockFromJObject(jClock)

            ' A JObject that yields no Clock is refused before the connection is even looked up.
            ' On this path exit is logged here and again by the Finally.
            If item Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Detailed, "No Clock", sourceMethodName)
                Return New IScheduleSr.UpdateClockItemsStartTimesResult() With {.FailMessage = PlayoutStringResources.NoClockSuppliedText}
            End If

            ___BRDebug.Append2(DebugMode.Detailed, If("ClockReference" & item?.ClockReference, ""))

            ' If no connection matches this session id, the next line throws a
            ' NullReferenceException. The Catch below turns it into a failed result.
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            ' The permission check comes before any storage access, so a station without remote
            ' schedule management gets only a fail message and nothing is read or changed.
            If Not remoteConnection.CanRemoteManageSchedule Then
                ___BRDebug.Append("Does not have Manage Schedule feature", DebugMode.Detailed, DebugIndent.None)
                Return New IScheduleSr.UpdateClockItemsStartTimesResult() With {.FailMessage = RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
            End If

            ' The running start time and iteration number from the caller go to storage unchanged
            ' inside this info object.
            Dim info As New Storage.UpdateClockRunningInfo() With {.RunningStartTime = runningStartTime, .IterationNumber = iterationNumber}
            Dim timeSpan As TimeSpan = Await remoteConnection.MyriadDatabase.ScheduleStorage.UpdateClockItemsStartTimesAsync(item, defaultStationRulesCriteria, info)

            Dim result As New IScheduleSr.UpdateClockItemsStartTimesResult() With {.ResultTimeSpan = timeSpan}

            ' The items are read after the awaited storage call, so each LineInfo reflects the
            ' clock as it stands after that call. The order follows ClockItems.
            For Each lineItem As LogItem In item.ClockItems
                result.Items.Add(New IScheduleSr.UpdateClockItemsStartTimesResult.LineInfo(lineItem))
            Next

            Return result

        Catch ex As Exception
            ' Every method in this file uses the same handler. It reports the exception and builds
            ' the result from it, so the client receives the error instead of a thrown fault.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New IScheduleSr.UpdateClockItemsStartTimesResult(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Detailed, "", sourceMethodName)
        End Try
    End Function

    ''' <summary>
    ''' Declared Async but awaits nothing, so it runs to completion synchronously before returning
    ''' its completed task. On refusal or error the integer returned is 0, with the reason attached.
    ''' </summary>
    Public Async Function ReadDefaultClockAssignmentSetReference(stationId As Integer) As Task(Of IntegerResult) Implements IScheduleSr.ReadDefaultClockAssignmentSetReference
        Const sourceMethodName = "ReadDefaultClockAssignmentSetReference"
        ___BRDebug.EnterMethod2(DebugMode.Detailed, "stationId " & stationId, sourceMethodName)
        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            ' A negative id means the caller's own station: for example, -1 becomes
            ' remoteConnection.StationId. Zero and positive ids are used as given.
            If stationId < 0 Then
                stationId = remoteConnection.StationId
            End If

            If Not remoteConnection.CanRemoteManageSchedule Then

                ___BRDebug.Append("Does not have Manage Schedule feature", DebugMode.Detailed, DebugIndent.None)
                Return New IntegerResult(0, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)

            End If
            ' Storage reads the default set reference for the resolved station. That value is
            ' returned as a successful IntegerResult.
            Dim setRef = remoteConnection.MyriadDatabase.ScheduleStorage.ReadDefaultClockAssignmentSetReference(stationId, True)
            Return New IntegerResult(setRef)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New IntegerResult(0, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Detailed, "", sourceMethodName)
        End Try

    End Function

    ''' <summary>
    ''' Returns summary infos for a station's clock assignment sets. includeDeleted is forwarded as
    ''' is, so the storage layer alone decides which deleted sets appear.
    ''' </summary>
    Public Async Function ReadClockAssignmentSetInfos(stationId As Integer, includeDeleted As Boolean) As Task(Of ObjectResult(Of List(Of ClockAssignmentSetInfo))) Implements IScheduleSr.ReadClockAssignmentSetInfos
        Const sourceMethodName = "ReadClockAssignmentSetInfos"
        ___BRDebug.EnterMethod2(DebugMode.Detailed, "stationId " & stationId & " , includeDeleted " & includeDeleted, sourceMethodName)
        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            If stationId < 0 Then
                stationId = remoteConnection.StationId
            End If

            If Not remoteConnection.CanRemoteManageSchedule Then
                ___BRDebug.Append("Does not have Manage Schedule feature", DebugMode.Detailed, DebugIndent.None)
                Return New ObjectResult(Of List(Of ClockAssignmentSetInfo))(Nothing, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            ' Logging happens after station resolution, so a request made with -1 records the real
            ' station id.
            remoteConnection.AddToLog(String.Format(PlayoutStringResources.ReadingClockAssignmentSetInfoForValueText, stationId), SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
            ' On refusal or error the list in the result is Nothing rather than empty. Callers
            ' must check the result before using the list.
            Dim clockAssignmentSets As List(Of ClockAssignmentSetInfo) = Await remoteConnection.MyriadDatabase.ScheduleStorage.ReadClockAssignmentSetInfosAsync(stationId, includeDeleted, True)
            Return New ObjectResult(Of List(Of ClockAssignmentSetInfo))(clockAssignmentSets)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of ClockAssignmentSetInfo))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Detailed, "", sourceMethodName)
        End Try

    End Function

    ''' <summary>
    ''' Reads one complete clock assignment set by reference. Both the reference and the resolved
    ''' station id are passed to storage.
    ''' </summary>
    Public Async Function ReadClockAssignmentSet(setReference As Integer, stationId As Integer) As Task(Of ObjectResult(Of ClockAssignmentSet)) Implements IScheduleSr.ReadClockAssignmentSet
        Const sourceMethodName = "ReadClockAssignmentSet"
        ___BRDebug.EnterMethod2(DebugMode.Detailed, "setReference " & setReference & " , stationId " & stationId.ToString(), sourceMethodName)
        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            If stationId < 0 Then
                stationId = remoteConnection.StationId
            End If
            If Not remoteConnection.CanRemoteManageSchedule Then
                ___BRDebug.Append("Does not have Manage Schedule feature", DebugMode.Detailed, DebugIndent.None)
                Return New ObjectResult(Of ClockAssignmentSet)(Nothing, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            ' The log entry records the set reference, not the station id.
            remoteConnection.AddToLog(String.Format(PlayoutStringResources.ReadingClockAssignmentSetValueText, setReference), SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
            Dim clockAssignmentSet As ClockAssignmentSet = Await remoteConnection.MyriadDatabase.ScheduleStorage.ReadClockAssignmentSetAsync(setReference, stationId, True)
            ' Whatever storage returns, including Nothing, is wrapped as the successful value. No
            ' separate not-found message is produced here.
            Return New ObjectResult(Of ClockAssignmentSet)(clockAssignmentSet)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of ClockAssignmentSet)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Detailed, "", sourceMethodName)
        End Try

    End Function
#End Region


End Class
