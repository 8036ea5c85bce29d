' Exposes schedule management to remote SignalR clients: converting clocks, building clocks from
' log items, moving clock assignment sets to and from JSON, station rules and scheduling presets.
' Most methods find the caller's connection from the SignalR connection id and refresh its
' last-message time. They then check, in order, that the station allows remote schedule
' management, that a user is logged in and that the user has the relevant permission, before
' handing off to schedule storage or core helpers. Failures are returned as result objects
' carrying a message or exception rather than thrown. Everything here is compiled only when
' TARGET_DB is not ACCESS.
#If TARGET_DB <> "ACCESS" Then
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports System.Linq
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Rules
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
#End If
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Newtonsoft.Json

Imports Newtonsoft.Json.Linq


Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of GaldeLio.MyriadRemote6.Core.ICallbackSr)

#If TARGET_DB <> "ACCESS" Then

    ''' <summary>
    ''' Builds a clock from the client's JSON and converts it to an advanced clock against the
    ''' connection's database. On success it returns the same clock object after
    ''' ConvertToAdvancedClock has run on it. A missing clock is rejected before the connection is
    ''' looked up, so that case needs no valid session.
    ''' </summary>
    Public Function ConvertSimpleClockToAdvancedClock(jClock As JObject) As ObjectResult(Of Schedule.Clock) Implements IScheduleSr.ConvertSimpleClockToAdvancedClock

        ___BRDebug.EnterMethod(DebugMode)

        Try
            'get clock
            Dim clock As Schedule.Clock = Me.GetClockFromJObject(jClock)

            If clock Is Nothing Then
                ___BRDebug.ExitMethod(DebugMode, "No Clock")
                Return New ObjectResult(Of Schedule.Clock)(Nothing, My.Resources.PlayoutStringResources.NoClockSuppliedText)
            End If

            ___BRDebug.Append(DebugMode, $"ClockReference{clock?.ClockReference}")

            'get connection
            Dim BRConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            'we don't do real ChangeStation calls so update 
            BRConnection.UpdateMessageReceivedDate()

            'check permission
            If BRConnection.CanRemoteManageSchedule = False Then
                ___BRDebug.Append("Does not have Manage Schedule feature")
                ' The station feature check comes before the login check. A station without remote
                ' schedule management therefore reports that, even to a caller who is not logged
                ' in.
                Return New ObjectResult(Of Schedule.Clock)(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            ' Missing Log permissions count as not logged in. The null-conditional chain sends a
            ' missing user or permission set down the same path.
            If BRConnection?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in")
                Return New ObjectResult(Of Schedule.Clock)(Nothing, My.Resources.GeneralResources.NotLoggedInText)
            End If
            ' Editing clocks is governed by the General permission CanEditScheduleClocks, not by
            ' any Log permission.
            If BRConnection.MyriadUser.MyriadPermissions.General.CanEditScheduleClocks = False Then
                ___BRDebug.Append("Doesn't have CanEditScheduleClocks permissions")
                Return New ObjectResult(Of Schedule.Clock)(Nothing, My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditClocksText)
            End If

            ' The write is logged before the conversion runs, so the entry appears even when the
            ' conversion then fails.
            BRConnection.AddToLog(
                String.Format(My.Resources.PlayoutStringResources.WritingClockValueText, clock.ClockReference, clock.ClockName),
                AppLogItemStruct.SourceTypeEnum.System,
                LoggingLevelEnum.Info)


            'convert
            If clock.ConvertToAdvancedClock(BRConnection.MyriadDatabase) Then
                Return New ObjectResult(Of Schedule.Clock)(clock)
            Else
                ' ConvertToAdvancedClock returning False gives a generic failure message with no
                ' clock.
                Return New ObjectResult(Of Schedule.Clock)(Nothing, My.Resources.PlayoutStringResources.FailedToConvertText)
            End If

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)

            ' Any exception, including a failed connection lookup, goes back to the client inside
            ' the result instead of breaking the hub call.
            Return New ObjectResult(Of Schedule.Clock)(0, ex)
        Finally
            ' Runs on every path, including the early returns inside the Try.
            ___BRDebug.ExitMethod(DebugMode)
        End Try

    End Function

    ''' <summary>
    ''' Turns a set of log items into a new clock through DbCoreMethods. The resetScheduledItems
    ''' flag is passed straight through. Null items are rejected before the connection lookup.
    ''' </summary>
    Public Function ConvertLogItemsToClock(stationId As Integer, items As LogItems, resetScheduledItems As Boolean) As ObjectResult(Of Schedule.Clock) Implements IScheduleSr.ConvertLogItemsToClock

        ___BRDebug.EnterMethod(DebugMode)

        Try
            'get clock
            If items Is Nothing Then
                ___BRDebug.ExitMethod(DebugMode, "No items")
                Return New ObjectResult(Of Schedule.Clock)(Nothing, My.Resources.PlayoutStringResources.NoClockSuppliedText)
            End If

            'get connection
            Dim BRConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            'we don't do real ChangeStation calls so update 
            BRConnection.UpdateMessageReceivedDate()

            ' Zero or negative falls back to the connection's current station. For example,
            ' stationId 0 becomes BRConnection.StationId here, whereas the preset and
            ' rules-reference methods below pass 0 through unchanged.
            If stationId <= 0 Then stationId = BRConnection.StationId

            'check permission
            If BRConnection.CanRemoteManageSchedule = False Then
                ___BRDebug.Append("Does not have Manage Schedule feature")
                Return New ObjectResult(Of Schedule.Clock)(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            If BRConnection?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in")
                Return New ObjectResult(Of Schedule.Clock)(Nothing, My.Resources.GeneralResources.NotLoggedInText)
            End If
            If BRConnection.MyriadUser.MyriadPermissions.General.CanEditScheduleClocks = False Then
                ___BRDebug.Append("Doesn't have CanEditScheduleClocks permissions")
                Return New ObjectResult(Of Schedule.Clock)(Nothing, My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditClocksText)
            End If


            'convert
            Dim clock As Schedule.Clock = DbCoreMethods.ConvertLogItemsToClock(stationId, items, resetScheduledItems)
            ' A Nothing clock from the converter is the only failure signal. Both outcomes are
            ' written to the connection log at Info level.
            If clock IsNot Nothing Then
                BRConnection.AddToLog(
                    String.Format(My.Resources.PlayoutStringResources.ConvertedLogItemsIntoAClockValueText, clock.ClockName),
                    AppLogItemStruct.SourceTypeEnum.System,
                    LoggingLevelEnum.Info)
                Return New ObjectResult(Of Schedule.Clock)(clock)
            End If

            BRConnection.AddToLog(
                My.Resources.PlayoutStringResources.FailedToConvertLogItemsIntoAClockText,
                AppLogItemStruct.SourceTypeEnum.System,
                LoggingLevelEnum.Info)

            ' Same failure text as ConvertSimpleClockToAdvancedClock, so the client cannot tell
            ' which conversion failed from the message alone.
            Return New ObjectResult(Of Schedule.Clock)(Nothing, My.Resources.PlayoutStringResources.FailedToConvertText)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            Return New ObjectResult(Of Schedule.Clock)(0, ex)
        Finally
            ___BRDebug.ExitMethod(DebugMode)
        End Try
    End Function

    ''' <summary>
    ''' Serializes an assignment set to JSON with Json.NET's default settings, for export. Nothing
    ''' here touches the connection or checks permissions.
    ''' </summary>
    Public Function GetClockAssignmentSetSerialization(assignmentSet As ClockAssignmentSet) As StringResult Implements IScheduleSr.GetClockAssignmentSetSerialization

        If assignmentSet Is Nothing Then
            Return New StringResult(Nothing, My.Resources.PlayoutStringResources.NoAssignmentSetWasSuppliedText)
        End If

        Try
            ' A serializer exception is returned inside the StringResult rather than thrown.
            Dim serialization As String = JsonConvert.SerializeObject(assignmentSet)
            Return New StringResult(serialization)
        Catch ex As Exception
            Return New StringResult(Nothing, ex)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds an assignment set from exported JSON so it can be imported as a new set for the
    ''' caller's current station. Blank or whitespace-only input fails at once, before any
    ''' connection lookup.
    ''' </summary>
    Public Function GetClockAssignmentSetFromSerialization(serialization As String) As ObjectResult(Of ClockAssignmentSet) Implements IScheduleSr.GetClockAssignmentSetFromSerialization

        If String.IsNullOrWhiteSpace(serialization) Then
            Return New ObjectResult(Of ClockAssignmentSet) With {.FailMessage = My.Resources.PlayoutStringResources.NoSerializationStringWasSuppliedText}
        End If

        Try

            ' The outer Try catches a failed connection lookup. The inner Try catches problems
            ' with the JSON itself.
            Dim BRConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            Try

                ' Input such as the JSON literal null deserializes to Nothing; the next assignment
                ' then throws and the inner Catch reports it.
                Dim assignmentSet As ClockAssignmentSet = JsonConvert.DeserializeObject(Of ClockAssignmentSet)(serialization)
                'N.B. We create a new assignment set on import so reset these values
                assignmentSet.SetReference = 0
                ' Zeroing SetReference marks the set as new, and the station is always taken from
                ' the connection, not from the imported data.
                assignmentSet.StationId = BRConnection.StationId
                ' The imported-marker text is appended after a space and the result trimmed. For
                ' example, "Weekday" becomes "Weekday" plus a space and the marker text.
                assignmentSet.SetName = (assignmentSet.SetName & " " & My.Resources.GeneralResources.ImportedWithBracketsText).Trim

                Return New ObjectResult(Of ClockAssignmentSet)(assignmentSet)

            Catch ex As Exception
                Return New ObjectResult(Of ClockAssignmentSet)(ex)
            End Try

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            Return New ObjectResult(Of ClockAssignmentSet)(ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns the default station rules reference for a station. Only the station feature is
    ''' checked; login and clock-editing permissions are not.
    ''' </summary>
    Public Function ReadDefaultStationRulesReference(stationId As Integer) As IntegerResult Implements IScheduleSr.ReadDefaultStationRulesReference

        ___BRDebug.EnterMethod(DebugMode, $"stationId:{stationId}")

        Try
            'get connection
            Dim BRConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            'we don't do real ChangeStation calls so update 
            BRConnection.UpdateMessageReceivedDate()

            'check permission
            If BRConnection.CanRemoteManageSchedule = False Then
                ___BRDebug.Append("Does not have Manage Schedule feature")
                Return New IntegerResult(0, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            ' Only negative ids fall back to the connection's station; 0 is passed to storage as
            ' given.
            If stationId < 0 Then stationId = BRConnection.StationId
            Dim value As Integer = BRConnection.MyriadDatabase.ScheduleStorage.ReadDefaultStationRulesReference(stationId, True)

            Return New IntegerResult(value)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            ' A failure gives 0 along with the exception, so a 0 value alone does not mean
            ' failure.
            Return New IntegerResult(0, ex)
        Finally
            ___BRDebug.ExitMethod(DebugMode)
        End Try
    End Function

    ''' <summary>
    ''' Lists the rule types a client can add for an item type. The list comes from AvailableRules
    ''' and depends only on itemType and schedulePlusFeaturesEnabled; the connection is used just
    ''' for the checks.
    ''' </summary>
    Public Function GetAvailableRules(itemType As MyriadItemTypes, schedulePlusFeaturesEnabled As Boolean) As ObjectResult(Of List(Of AvailableRuleItem)) Implements IScheduleSr.GetAvailableRules

        Try
            'get connection
            Dim BRConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            'we don't do real ChangeStation calls so update 
            BRConnection.UpdateMessageReceivedDate()

            ''check permission
            If BRConnection.CanRemoteManageSchedule = False Then
                Return New ObjectResult(Of List(Of AvailableRuleItem))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            If BRConnection?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Return New ObjectResult(Of List(Of AvailableRuleItem))(Nothing, My.Resources.GeneralResources.NotLoggedInText)
            End If
            If BRConnection.MyriadUser.MyriadPermissions.General.CanEditScheduleClocks = False Then
                ' Rules are gated by the clock-editing permission, but the failure text speaks of
                ' station rules.
                Return New ObjectResult(Of List(Of AvailableRuleItem))(Nothing, My.Resources.PlayoutStringResources.NoPermissionsToEditStationRulesText)
            End If

            Dim rules As List(Of AvailableRuleItem) = AvailableRules.GetAvailableRules(itemType, schedulePlusFeaturesEnabled)

            Return New ObjectResult(Of List(Of AvailableRuleItem))(rules)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection to get available rules for", ex)
            Return New ObjectResult(Of List(Of AvailableRuleItem))(ex)
        End Try

    End Function

    ''' <summary>
    ''' Counts conflicts within a supplied rules list without any connection lookup or permission
    ''' check. It returns the count together with the same list object that was passed in.
    ''' </summary>
    Public Function CheckStationRulesListForConflicts(params As IScheduleSr.CheckStationRulesListParams) As IScheduleSr.CheckStationRulesListResult Implements IScheduleSr.CheckStationRulesListForConflicts
        ' A missing params object or a missing Rules list both produce the no-rules message.
        If params?.Rules Is Nothing Then
            Return New IScheduleSr.CheckStationRulesListResult() With {.FailMessage = My.Resources.PlayoutStringResources.NoRulesSpecifiedText}
        End If
        Dim conflictCount As Integer = StationRulesShared.CheckStationRulesListForConflicts(params.Rules)

        Return New IScheduleSr.CheckStationRulesListResult() With {.ConflictCount = conflictCount, .Rules = params.Rules}
    End Function

    ''' <summary>
    ''' Creates a fresh rule from the rule number of an available-rule entry, after the same checks
    ''' as GetAvailableRules.
    ''' </summary>
    Public Function GetNewRule(basedOnRule As AvailableRuleItem) As ObjectResult(Of RuleBase) Implements IScheduleSr.GetNewRule
        Try
            'get connection
            Dim BRConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            'we don't do real ChangeStation calls so update 
            BRConnection.UpdateMessageReceivedDate()

            ''check permission
            If BRConnection.CanRemoteManageSchedule = False Then
                Return New ObjectResult(Of RuleBase)(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            If BRConnection?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Return New ObjectResult(Of RuleBase)(Nothing, My.Resources.GeneralResources.NotLoggedInText)
            End If
            If BRConnection.MyriadUser.MyriadPermissions.General.CanEditScheduleClocks = False Then
                Return New ObjectResult(Of RuleBase)(Nothing, My.Resources.PlayoutStringResources.NoPermissionsToEditStationRulesText)
            End If

            ' A Nothing basedOnRule throws here, and the Catch below turns that into a failed
            ' result.
            Dim result As RuleBase = Schedule.Storage.GetNewRule(basedOnRule.RuleNumber)
            Return New ObjectResult(Of RuleBase)(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection to get new rule for", ex)
            Return New ObjectResult(Of RuleBase)(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads scheduling presets for a station. These are gated by the Log permission
    ''' CanMassEditLogRemotely, not by clock editing.
    ''' </summary>
    Public Function ReadSchedulingPresets(stationId As Integer) As ObjectResult(Of List(Of Schedule.SchedulingPreset)) Implements IScheduleSr.ReadSchedulingPresets
        Try
            'get connection
            Dim BRConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            'we don't do real ChangeStation calls so update 
            BRConnection.UpdateMessageReceivedDate()

            ''check permission
            If BRConnection.CanRemoteManageSchedule = False Then
                Return New ObjectResult(Of List(Of Schedule.SchedulingPreset))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            If BRConnection?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Return New ObjectResult(Of List(Of Schedule.SchedulingPreset))(Nothing, My.Resources.GeneralResources.NotLoggedInText)
            End If
            If BRConnection.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely = False Then
                ___BRDebug.Append("Doesn't have CanMassEditLogRemotely permissions")
                Return New ObjectResult(Of List(Of Schedule.SchedulingPreset)) With {.FailMessage = My.Resources.PlayoutStringResources.DontHavePermissionsToEditTheLogRemotelyCannotReadSchedulingPresetsText}
            End If

            If stationId < 0 Then stationId = BRConnection.StationId
            ' Storage already returns the result type, so it is passed back as is.
            Return BRConnection.MyriadDatabase.ScheduleStorage.ReadSchedulingPresets(stationId)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection to read the scheduling presets for", ex)
            Return New ObjectResult(Of List(Of Schedule.SchedulingPreset))(ex)
        End Try
    End Function


    ''' <summary>
    ''' Saves scheduling settings under a preset name. It needs the same feature, login and
    ''' CanMassEditLogRemotely checks as reading presets.
    ''' </summary>
    Public Function WriteSchedulingPreset(stationId As Integer, presetName As String, settings As Scheduling.ScheduleLogSettings) As BooleanResult Implements IScheduleSr.WriteSchedulingPreset
        Try
            'get connection
            Dim BRConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            'we don't do real ChangeStation calls so update 
            BRConnection.UpdateMessageReceivedDate()

            ''check permission
            If BRConnection.CanRemoteManageSchedule = False Then
                Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If
            If BRConnection?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
            End If
            If BRConnection.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely = False Then
                Dim value = "Doesn't have CanMassEditLogRemotely permissions"
                ___BRDebug.Append(value)
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.DontHavePermissionsToEditTheLogRemotelyCannotSaveSchedulingPresetText)
            End If


            ' Negative ids map to the connection's station; 0 is kept.
            If stationId < 0 Then stationId = BRConnection.StationId
            ' presetName and settings reach storage unchecked, and the storage result is returned
            ' directly.
            Return BRConnection.MyriadDatabase.ScheduleStorage.WriteSchedulingPreset(stationId, presetName, settings)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection to write the scheduling preset for", ex)
            Return New BooleanResult(ex)
        End Try


    End Function


#End If

End Class
