' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): the clock assignment sets part 005's news piece writes and checks for overlap,
' kept in memory per station with one default per station, and the station's schedule elements
' (clocks, those sets, station rules) listed as the schedule storage keeps them.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Schedule

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class ScheduleStorage

        Private ReadOnly _ClockAssignmentSets As New List(Of ClockAssignmentSet)

        ''' <summary>The station's clocks, clock assignment sets (as their infos) or station rules (as their information) stored, as schedule elements.</summary>
        Public Async Function ReadScheduleElementsAsync(elementType As Storage.ScheduleElementTypeEnum, stationId As Integer, includeDeleted As Boolean, parentReference As Integer?, silentMode As Boolean) As Task(Of List(Of IScheduleElement))
            Select Case elementType
                Case Storage.ScheduleElementTypeEnum.Clock
                    Return ReadStationClocks(stationId, includeDeleted).Cast(Of IScheduleElement).ToList()
                Case Storage.ScheduleElementTypeEnum.ClockAssignmentSet
                    Return (Await ReadClockAssignmentSetInfosAsync(stationId, includeDeleted, silentMode)).Cast(Of IScheduleElement).ToList()
                Case Else
                    Return (Await ReadStationRulesInformationAsync(stationId, includeDeleted, silentMode)).Cast(Of IScheduleElement).ToList()
            End Select
        End Function

        Public Function WriteClockAssignmentSetAsync(assignmentSet As ClockAssignmentSet, flags As Storage.WriteFlags) As Task(Of BooleanResult)
            If assignmentSet Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No clock assignment set was supplied."))
            SyncLock _ClockAssignmentSets
                If assignmentSet.SetReference <= 0 Then assignmentSet.SetReference = If(_ClockAssignmentSets.Any, _ClockAssignmentSets.Max(Function(s) s.SetReference), 0) + 1
                _ClockAssignmentSets.RemoveAll(Function(s) s.SetReference = assignmentSet.SetReference)
                _ClockAssignmentSets.Add(CloneObject.CloneEx(assignmentSet))
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Makes the set the station's default (and no other set of the station).</summary>
        Public Function SetClockAssignmentSetAsDefaultAsync(stationId As Integer, setReference As Integer, silentMode As Boolean) As Task(Of BooleanResult)
            SyncLock _ClockAssignmentSets
                If Not _ClockAssignmentSets.Any(Function(s) s.StationId = stationId AndAlso s.SetReference = setReference) Then Return Task.FromResult(New BooleanResult(False, $"No clock assignment set has reference {setReference}"))
                For Each s In _ClockAssignmentSets.Where(Function(x) x.StationId = stationId)
                    s.IsDefault = (s.SetReference = setReference)
                Next
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule

    ''' <summary>An element of the schedule (clock, assignment set, rule) as lists show it.</summary>
    Public Interface IScheduleElement
        ReadOnly Property ElementName As String
    End Interface

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class ClockAssignmentSet
        Public Property SetName As String = ""
        Public Property IsDefault As Boolean
        Public Property StartDate As Date?
        Public Property EndDate As Date?

        ''' <summary>True when both sets have date ranges and they overlap (a set without dates overlaps none).</summary>
        Public Function IsOverlapping(other As ClockAssignmentSetInfo) As Boolean
            If other Is Nothing OrElse other.SetReference = SetReference OrElse other.StationId <> StationId Then Return False
            If Not (StartDate.HasValue AndAlso EndDate.HasValue AndAlso other.StartDate.HasValue AndAlso other.EndDate.HasValue) Then Return False
            Return StartDate.Value <= other.EndDate.Value AndAlso other.StartDate.Value <= EndDate.Value
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule

    ''' <summary>What a list of assignment sets shows of one.</summary>
    Public Class ClockAssignmentSetInfo
        Implements IScheduleElement

        Public Property SetReference As Integer
        Public Property StationId As Integer
        Public Property IsDefault As Boolean
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public ReadOnly Property ElementName As String Implements IScheduleElement.ElementName

        Public Sub New()
        End Sub

        Public Sub New(assignmentSet As ClockAssignmentSet)
            SetReference = assignmentSet.SetReference
            StationId = assignmentSet.StationId
            IsDefault = assignmentSet.IsDefault
            StartDate = assignmentSet.StartDate
            EndDate = assignmentSet.EndDate
            _ElementName = assignmentSet.SetName
        End Sub
    End Class

End Namespace
