' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the members of the remote edit hub's schedule contract that part 005's clock,
' station rules, scheduling preset, deck shift and pre-schedule check pieces of ConnectionSr implement
' (Schedule .vb, .DeckShifts, .PreScheduleCheck), each with the signature of its implementation, and the core library's
' RemoteException, which the hub's pieces name both unqualified and as MyriadRemote6.Core.RemoteException.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AutoSchedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json.Linq

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IScheduleSr
        Function ConvertSimpleClockToAdvancedClock(jClock As JObject) As ObjectResult(Of Clock)
        Function ConvertLogItemsToClock(stationId As Integer, items As LogItems, resetScheduledItems As Boolean) As ObjectResult(Of Clock)
        Function GetClockAssignmentSetSerialization(assignmentSet As ClockAssignmentSet) As StringResult
        Function GetClockAssignmentSetFromSerialization(serialization As String) As ObjectResult(Of ClockAssignmentSet)
        Function ReadDefaultStationRulesReference(stationId As Integer) As IntegerResult
        Function GetAvailableRules(itemType As MyriadItemTypes, schedulePlusFeaturesEnabled As Boolean) As ObjectResult(Of List(Of AvailableRuleItem))
        Function CheckStationRulesListForConflicts(params As CheckStationRulesListParams) As CheckStationRulesListResult
        Function GetNewRule(basedOnRule As AvailableRuleItem) As ObjectResult(Of RuleBase)
        Function ReadSchedulingPresets(stationId As Integer) As ObjectResult(Of List(Of SchedulingPreset))
        Function WriteSchedulingPreset(stationId As Integer, presetName As String, settings As Scheduling.ScheduleLogSettings) As BooleanResult
        Function ReadDeckShiftsSr(itemType As MediaItemTypes?, categoryNumber As Integer?, shiftType As Media.ShiftTypeEnum?) As Task(Of ObjectResult(Of List(Of Media.CategoryDeckShifts)))
        Function WriteDeckShifts(shifts As Media.CategoryDeckShifts, silentMode As Boolean) As Task(Of BooleanResult)
        Function PreScheduleCheck(params As AutoScheduleLogByTaskParams, callbackId As Integer) As Task(Of PreScheduleCheckResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    ''' <summary>An error passed back to a remote caller, wrapping the error that happened here.</summary>
    Public Class RemoteException
        Inherits Exception

        Public Sub New(innerException As Exception)
            MyBase.New(innerException?.Message, innerException)
        End Sub

    End Class

End Namespace
