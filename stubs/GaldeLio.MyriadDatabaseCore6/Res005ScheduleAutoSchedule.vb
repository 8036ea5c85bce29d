' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' automatic scheduler that part 005's pre-schedule check and auto-schedule pieces of the remote edit hub
' (ConnectionSr-Schedule.PreScheduleCheck, .AutoScheduleLog) run, and part 001's log command. Each hour of the range takes the clock
' that the station's clock assignment set (the set whose dates cover the hour's day, else the default
' set) assigns to its weekday and hour, both in local time; the clock's items are written into the hour
' of the station's log kept in memory. Hours that already hold items are left as they are. No media
' library or station rules are here, so the clock's items go in as the clock holds them.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>The clock a clock assignment set gives one hour of the week (local time).</summary>
    Public Class ClockAssignment
        Public Property DayOfWeek As DayOfWeek
        Public Property Hour As Integer
        Public Property ClockReference As Integer
    End Class

    Partial Public Class ClockAssignmentSet
        Public Property Assignments As New List(Of ClockAssignment)
    End Class

    Partial Public Class AutoSchedule

        Partial Public Class PreScheduleCheckResult
            Public Sub New(ex As Exception)
                SetError(Nothing, ex)
            End Sub
            ''' <summary>The failure of another check (for example the station exports' entitlements).</summary>
            Public Sub New(other As ResultBase)
                Success = other IsNot Nothing AndAlso other.Success
                If Not Success Then SetError(If(other?.FailOrExceptionMessage(), "No result"), other?.Exception)
            End Sub
        End Class

        ''' <summary>Checks that every hour of the range has a stored clock assigned to it; the first hour without one fails the check.</summary>
        Public Async Function PreScheduleCheckAsync(params As AutoScheduleParams) As Task(Of PreScheduleCheckResult)
            Dim found = Await FindHourClocksAsync(params)
            If found.FailMessage IsNot Nothing Then Return New PreScheduleCheckResult(found.FailMessage)
            Return New PreScheduleCheckResult()
        End Function

        ''' <summary>Writes each hour's clock items into the station's log (after the pre-schedule check passes).</summary>
        Public Async Function AutoScheduleAsync(params As AutoScheduleParams, options As Object) As Task(Of AutoScheduleResult)
            Dim found = Await FindHourClocksAsync(params)
            If found.FailMessage IsNot Nothing Then Return New AutoScheduleResult(False) With {.Message = found.FailMessage}

            Dim log = MyriadDatabase.GetSharedPlayoutLog(StationId, True)
            Dim scheduled = 0
            For Each hourClock In found.Hours
                Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(hourClock.HourUtc)
                If log.ReadItems(New LogItemSequence(sequenceBase, 0), New LogItemSequence(sequenceBase, MyriadLog.SequenceLastHourIndex), LogItemAdditionalInfoEnum.None).Count > 0 Then Continue For
                For Each clockItem In hourClock.Clock.ClockItems.Select(Function(item, index) (Item:=CloneObject.CloneEx(item), Index:=index))
                    clockItem.Item.Reference = 0
                    clockItem.Item.ItemSequence = New LogItemSequence(sequenceBase, (clockItem.Index + 1) * 100)
                    log.WriteNewItem(clockItem.Item, params.SilentMode)
                Next
                scheduled += 1
            Next
            Return New AutoScheduleResult(True) With {.Message = $"{scheduled} of {found.Hours.Count} hours scheduled"}
        End Function

        Private Async Function FindHourClocksAsync(params As AutoScheduleParams) As Task(Of (Hours As List(Of (HourUtc As Date, Clock As Schedule.Clock)), FailMessage As String))
            Dim hours As New List(Of (HourUtc As Date, Clock As Schedule.Clock))
            If params Is Nothing OrElse MyriadDatabase Is Nothing Then Return (hours, "No parameters were supplied")
            params.ResolveDateRange()

            Dim first = params.FirstHourUtc.ToUniversalTime()
            Dim hourUtc = New Date(first.Year, first.Month, first.Day, first.Hour, 0, 0, DateTimeKind.Utc)
            While hourUtc <= params.LastHourUtc.ToUniversalTime()
                Dim found = Await MyriadDatabase.ScheduleStorage.FindAssignedClockAsync(StationId, hourUtc.ToLocalTime())
                If found.Clock Is Nothing Then Return (hours, found.FailMessage)
                hours.Add((hourUtc, found.Clock))
                hourUtc = hourUtc.AddHours(1)
            End While
            Return (hours, Nothing)
        End Function

    End Class

    Partial Public Class ScheduleStorage

        ''' <summary>The clock the station's clock assignment set (the set whose dates cover the local hour's day, else the default set) assigns to the hour's weekday and hour, with that set; or why there is none.</summary>
        Friend Async Function FindAssignedClockAsync(stationId As Integer, local As Date) As Task(Of (AssignmentSet As ClockAssignmentSet, Clock As Schedule.Clock, FailMessage As String))
            Dim sets = Await ReadClockAssignmentSetInfosAsync(stationId, False, True)
            Dim defaultReference = ReadDefaultClockAssignmentSetReference(stationId, True)
            Dim covering = sets.FirstOrDefault(Function(s) s.StartDate.HasValue AndAlso s.EndDate.HasValue AndAlso s.StartDate.Value.Date <= local.Date AndAlso local.Date <= s.EndDate.Value.Date)
            Dim setReference = If(covering?.SetReference, If(sets.Any(Function(s) s.SetReference = defaultReference), defaultReference, 0))
            If setReference = 0 Then Return (Nothing, Nothing, $"No clock assignment set covers {local:g}")

            Dim assignmentSet = Await ReadClockAssignmentSetAsync(setReference, stationId, True)
            Dim assignment = assignmentSet?.Assignments?.FirstOrDefault(Function(a) a.DayOfWeek = local.DayOfWeek AndAlso a.Hour = local.Hour)
            If assignment Is Nothing Then Return (assignmentSet, Nothing, $"No clock is assigned to {local:g} in {assignmentSet?.SetName}")

            Dim clock = ReadClock(assignment.ClockReference, Nothing, stationId, False, True)
            If Not clock.Success OrElse clock.Result Is Nothing Then Return (assignmentSet, Nothing, $"The clock assigned to {local:g} is not stored")
            Return (assignmentSet, clock.Result, Nothing)
        End Function

    End Class

End Namespace
