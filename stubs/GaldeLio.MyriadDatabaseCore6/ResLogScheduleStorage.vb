' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' schedule storage that part 005's schedule pieces of the remote edit hub (ConnectionSr) read and
' write. No SQL Server runs here: clocks, clock-assignment sets, station rules, scheduling presets and
' deck shifts written are kept in memory (each clock as its JSON, so a read hands back a copy) and read
' back; what nothing wrote reads as empty. A clock's items are timed one after another from the
' running start by their lengths, whose sum is the clock's length.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Rules
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class ScheduleStorage

        Private ReadOnly _Clocks As New Dictionary(Of Integer, String)
        Private ReadOnly _DeletedClocks As New HashSet(Of Integer)
        Private ReadOnly _StationRules As New Dictionary(Of Integer, StationRules)
        Private ReadOnly _Presets As New Dictionary(Of Tuple(Of Integer, String), Scheduling.ScheduleLogSettings)
        Private ReadOnly _DeckShifts As New List(Of CategoryDeckShifts)
        Private ReadOnly _Modified As New Dictionary(Of Tuple(Of Schedule.Storage.ScheduleElementTypeEnum, Integer), Date)
        Private _LastReference As Integer

        ''' <summary>Each station's item count per category (none are counted here).</summary>
        Public ReadOnly Property AllStationsItemCountPerCategory As New Dictionary(Of Integer, List(Of ItemCountStructure))

        Private Function NextReference() As Integer
            Return Threading.Interlocked.Increment(_LastReference)
        End Function

        Private Sub Touch(elementType As Schedule.Storage.ScheduleElementTypeEnum, reference As Integer)
            SyncLock _Modified
                _Modified(Tuple.Create(elementType, reference)) = Date.UtcNow
            End SyncLock
        End Sub

        Private Function StoredClocks() As List(Of Clock)
            SyncLock _Clocks
                Return _Clocks.Values.Select(Function(json) JsonConvert.DeserializeObject(Of Clock)(json)).ToList()
            End SyncLock
        End Function

#Region "Clocks"

        ''' <summary>Keeps the clock (a new one gets the next reference, set on the clock given).</summary>
        Public Function WriteClock(clock As Clock, flags As Schedule.Storage.WriteFlags) As IntegerResult
            If clock Is Nothing Then Return New IntegerResult(0, "No clock was supplied", Nothing)
            If clock.ClockReference <= 0 Then clock.ClockReference = NextReference()
            SyncLock _Clocks
                _Clocks(clock.ClockReference) = JsonConvert.SerializeObject(clock)
                _DeletedClocks.Remove(clock.ClockReference)
            End SyncLock
            Touch(Schedule.Storage.ScheduleElementTypeEnum.Clock, clock.ClockReference)
            Return New IntegerResult(clock.ClockReference)
        End Function

        ''' <summary>The clock kept under the reference; a failed result when there is none.</summary>
        Public Function ReadClock(clockReference As Integer, transaction As Object, attributesStationId As Integer, expandClockInClock As Boolean, silentMode As Boolean) As ObjectResult(Of Clock)
            Dim json As String = Nothing
            SyncLock _Clocks
                If _DeletedClocks.Contains(clockReference) OrElse Not _Clocks.TryGetValue(clockReference, json) Then
                    Return New ObjectResult(Of Clock)(Nothing, "No clock is stored with that reference")
                End If
            End SyncLock
            Return New ObjectResult(Of Clock)(JsonConvert.DeserializeObject(Of Clock)(json))
        End Function

        Public Function DeleteClockAsync(stationId As Integer, clockReference As Integer, silentMode As Boolean) As Task(Of BooleanResult)
            SyncLock _Clocks
                If Not _Clocks.ContainsKey(clockReference) OrElse Not _DeletedClocks.Add(clockReference) Then
                    Return Task.FromResult(New BooleanResult(False, "No clock is stored with that reference"))
                End If
            End SyncLock
            Touch(Schedule.Storage.ScheduleElementTypeEnum.Clock, clockReference)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>A new, unsaved clock for the station.</summary>
        Public Function GetNewClock(stationId As Integer) As Clock
            Return New Clock With {.StationId = stationId}
        End Function

        ''' <summary>Gives the new clock the settings' name and station rules.</summary>
        Public Function PopulateClockWithSettingsAsync(clock As Clock, settings As NewClockSettings) As Task(Of BooleanResult)
            If clock Is Nothing OrElse settings Is Nothing Then Return Task.FromResult(New BooleanResult(False))
            clock.ClockName = If(settings.ClockName, clock.ClockName)
            clock.StationRulesReference = settings.StationRulesReference
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function ReadClockName(clockReference As Integer, silentMode As Boolean) As String
            Dim result = ReadClock(clockReference, Nothing, 0, False, silentMode)
            Return If(result.Result?.ClockName, "")
        End Function

        Public Function ReadClockNames(stationId As Integer, silentMode As Boolean) As List(Of Tuple(Of Integer, String))
            Return ReadStationClocks(stationId, False).Select(Function(c) Tuple.Create(c.ClockReference, c.ClockName)).ToList()
        End Function

        Public Function ReadClockInfosAsync(stationId As Integer, includeDeleted As Boolean, silentMode As Boolean) As Task(Of List(Of ClockInfo))
            Return Task.FromResult(ReadStationClocks(stationId, includeDeleted).Select(Function(c) New ClockInfo With {.ClockReference = c.ClockReference, .ClockName = c.ClockName, .StationId = c.StationId}).ToList())
        End Function

        Public Function ReadClockShowTitlesAsync(stationId As Integer) As Task(Of ObjectResult(Of List(Of String)))
            Return Task.FromResult(New ObjectResult(Of List(Of String))(ReadStationClocks(stationId, False).Select(Function(c) c.ShowTitle).Where(Function(t) Not String.IsNullOrEmpty(t)).Distinct().ToList()))
        End Function

        Private Function ReadStationClocks(stationId As Integer, includeDeleted As Boolean) As List(Of Clock)
            Dim deleted As HashSet(Of Integer)
            SyncLock _Clocks
                deleted = New HashSet(Of Integer)(_DeletedClocks)
            End SyncLock
            Return StoredClocks().Where(Function(c) c.StationId = stationId AndAlso (includeDeleted OrElse Not deleted.Contains(c.ClockReference))).
                OrderBy(Function(c) c.ClockReference).ToList()
        End Function

        ''' <summary>Gives the clock's items their estimated start and end (times of day from the running start) from the lengths of the items before them; answers the clock's length, their sum.</summary>
        Public Function UpdateClockItemsStartTimesAsync(clock As Clock, criteria As Schedule.Storage.AllItemTypeCategoryCriteria, info As Schedule.Storage.UpdateClockRunningInfo) As Task(Of TimeSpan)
            Return Task.FromResult(MyriadLog.SetEstimatedTimes(clock.ClockItems, Date.MinValue.Add(info.RunningStartTime)))
        End Function

#End Region

#Region "Clock assignment sets"

        Public Function ReadClockAssignmentSetInfosAsync(stationId As Integer, includeDeleted As Boolean, silentMode As Boolean) As Task(Of List(Of ClockAssignmentSetInfo))
            SyncLock _ClockAssignmentSets
                Return Task.FromResult(_ClockAssignmentSets.Where(Function(s) s.StationId = stationId AndAlso (includeDeleted OrElse Not s.IsDeleted)).
                    Select(Function(s) New ClockAssignmentSetInfo(s)).ToList())
            End SyncLock
        End Function

        Public Function ReadClockAssignmentSetAsync(setReference As Integer, stationId As Integer, silentMode As Boolean) As Task(Of ClockAssignmentSet)
            SyncLock _ClockAssignmentSets
                Return Task.FromResult(_ClockAssignmentSets.FirstOrDefault(Function(s) s.SetReference = setReference))
            End SyncLock
        End Function

        Public Function ReadDefaultClockAssignmentSetReference(stationId As Integer, silentMode As Boolean) As Integer
            SyncLock _ClockAssignmentSets
                Return If(_ClockAssignmentSets.FirstOrDefault(Function(s) s.StationId = stationId AndAlso s.IsDefault)?.SetReference, 0)
            End SyncLock
        End Function

        Public Async Function SetClockAssignmentSetAsDefaultAsync(stationId As Integer, setReference As Integer) As Task(Of Boolean)
            Return (Await SetClockAssignmentSetAsDefaultAsync(stationId, setReference, True)).Result
        End Function

        Public Function DeleteClockAssignmentSetAsync(stationId As Integer, setReference As Integer) As Task(Of BooleanResult)
            Return Task.FromResult(SetAssignmentSetDeleted(setReference, True))
        End Function

        Private Function SetAssignmentSetDeleted(setReference As Integer, deleted As Boolean) As BooleanResult
            SyncLock _ClockAssignmentSets
                Dim found = _ClockAssignmentSets.FirstOrDefault(Function(s) s.SetReference = setReference)
                If found Is Nothing Then Return New BooleanResult(False, "No clock assignment set is stored with that reference")
                found.IsDeleted = deleted
            End SyncLock
            Touch(Schedule.Storage.ScheduleElementTypeEnum.ClockAssignmentSet, setReference)
            Return New BooleanResult(True)
        End Function

#End Region

#Region "Station rules"

        Public Function WriteStationRules(rules As StationRules, flags As Schedule.Storage.WriteFlags) As IntegerResult
            If rules Is Nothing Then Return New IntegerResult(0, "No station rules were supplied", Nothing)
            If rules.RulesReference <= 0 Then rules.RulesReference = NextReference()
            SyncLock _StationRules
                _StationRules(rules.RulesReference) = rules
            End SyncLock
            Touch(Schedule.Storage.ScheduleElementTypeEnum.StationRules, rules.RulesReference)
            Return New IntegerResult(rules.RulesReference)
        End Function

        Public Function ReadStationRulesAsync(rulesReference As Integer, silentMode As Boolean) As Task(Of StationRules)
            SyncLock _StationRules
                Dim found As StationRules = Nothing
                _StationRules.TryGetValue(rulesReference, found)
                Return Task.FromResult(If(found IsNot Nothing AndAlso Not found.IsDeleted, found, Nothing))
            End SyncLock
        End Function

        ''' <summary>The reference of the station's rules marked default (as written or set); 0 when none is.</summary>
        Public Function ReadDefaultStationRulesReference(stationId As Integer, silentMode As Boolean) As Integer
            SyncLock _StationRules
                Return If(_StationRules.Values.FirstOrDefault(Function(r) r.StationId = stationId AndAlso r.IsDefault AndAlso Not r.IsDeleted)?.RulesReference, 0)
            End SyncLock
        End Function

        Public Async Function ReadDefaultStationRulesAsync(stationId As Integer, silentMode As Boolean) As Task(Of StationRules)
            Return Await ReadStationRulesAsync(ReadDefaultStationRulesReference(stationId, silentMode), silentMode)
        End Function

        Public Function SetStationRulesAsDefaultAsync(stationId As Integer, rulesReference As Integer, silentMode As Boolean) As Task(Of BooleanResult)
            SyncLock _StationRules
                If Not _StationRules.ContainsKey(rulesReference) Then Return Task.FromResult(New BooleanResult(False, "No station rules are stored with that reference"))
                For Each stored In _StationRules.Values.Where(Function(r) r.StationId = stationId)
                    stored.IsDefault = stored.RulesReference = rulesReference
                Next
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function DeleteStationRulesAsync(stationId As Integer, rulesReference As Integer) As Task(Of BooleanResult)
            SyncLock _StationRules
                Dim found As StationRules = Nothing
                If Not _StationRules.TryGetValue(rulesReference, found) Then Return Task.FromResult(New BooleanResult(False, "No station rules are stored with that reference"))
                found.IsDeleted = True
            End SyncLock
            Touch(Schedule.Storage.ScheduleElementTypeEnum.StationRules, rulesReference)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function ReadStationRulesInformationAsync(stationId As Integer, includeDeleted As Boolean, silentMode As Boolean) As Task(Of List(Of StationRulesInformation))
            SyncLock _StationRules
                Return Task.FromResult(_StationRules.Values.Where(Function(r) r.StationId = stationId AndAlso (includeDeleted OrElse Not r.IsDeleted)).
                    Select(Function(r) New StationRulesInformation With {.RulesReference = r.RulesReference, .RulesName = r.RulesName, .StationId = r.StationId, .IsDefault = r.IsDefault}).ToList())
            End SyncLock
        End Function

        ''' <summary>New station rules for the station, with no rules in them.</summary>
        Public Function GetNewStationRules(stationId As Integer, allowCrossfade As Boolean, setToDefaults As Boolean) As StationRules
            Return New StationRules With {.StationId = stationId}
        End Function

        ''' <summary>The rule sets stored for an item type; none are stored here.</summary>
        Public Function ReadRuleSetsAsync(stationId As Integer, itemType As MediaItemTypes, setType As RuleSet.SetTypeEnum, setReference As Integer?, attributeNumber As Integer?, ensureHasAllRules As Boolean, silentMode As Boolean) As Task(Of List(Of RuleSet))
            Return Task.FromResult(New List(Of RuleSet))
        End Function

#End Region

#Region "Schedule elements"

        Public Async Function RestoreScheduleElementAsync(stationId As Integer, elementType As Schedule.Storage.ScheduleElementTypeEnum, reference As Integer) As Task(Of BooleanResult)
            Select Case elementType
                Case Schedule.Storage.ScheduleElementTypeEnum.Clock
                    SyncLock _Clocks
                        If Not _DeletedClocks.Remove(reference) Then Return New BooleanResult(False, "No deleted clock is stored with that reference")
                    End SyncLock
                    Return New BooleanResult(True)
                Case Schedule.Storage.ScheduleElementTypeEnum.ClockAssignmentSet
                    Return SetAssignmentSetDeleted(reference, False)
                Case Else
                    SyncLock _StationRules
                        Dim found As StationRules = Nothing
                        If Not _StationRules.TryGetValue(reference, found) Then Return New BooleanResult(False, "No station rules are stored with that reference")
                        found.IsDeleted = False
                    End SyncLock
                    Return New BooleanResult(True)
            End Select
        End Function

        ''' <summary>The elements of the type written or deleted since the time (all of them when no time is given).</summary>
        Public Function ReadItemsModifiedSinceAsync(stationId As Integer, itemType As IScheduleElement.ScheduleElementType, modifiedSinceUtc As Date?) As Task(Of ObjectResult(Of List(Of ScheduleItemsModifiedSinceResult)))
            Dim elementType = CType(CInt(itemType), Schedule.Storage.ScheduleElementTypeEnum)
            Dim result As List(Of ScheduleItemsModifiedSinceResult)
            SyncLock _Modified
                result = _Modified.Where(Function(m) m.Key.Item1 = elementType AndAlso (Not modifiedSinceUtc.HasValue OrElse m.Value > modifiedSinceUtc.Value)).
                    Select(Function(m) New ScheduleItemsModifiedSinceResult With {.Reference = m.Key.Item2, .ModifiedDateUtc = m.Value}).ToList()
            End SyncLock
            Return Task.FromResult(New ObjectResult(Of List(Of ScheduleItemsModifiedSinceResult))(result))
        End Function

#End Region

#Region "Presets and decks"

        Public Function ReadSchedulingPresets(stationId As Integer) As ObjectResult(Of List(Of SchedulingPreset))
            SyncLock _Presets
                Return New ObjectResult(Of List(Of SchedulingPreset))(_Presets.Where(Function(p) p.Key.Item1 = stationId).
                    Select(Function(p) New SchedulingPreset With {.StationId = stationId, .PresetName = p.Key.Item2, .Settings = p.Value}).ToList())
            End SyncLock
        End Function

        Public Function WriteSchedulingPreset(stationId As Integer, presetName As String, settings As Scheduling.ScheduleLogSettings) As BooleanResult
            If String.IsNullOrWhiteSpace(presetName) Then Return New BooleanResult(False, "No preset name was supplied")
            SyncLock _Presets
                _Presets(Tuple.Create(stationId, presetName)) = settings
            End SyncLock
            Return New BooleanResult(True)
        End Function

        Public Function DeleteSchedulingPreset(stationId As Integer, presetName As String) As BooleanResult
            SyncLock _Presets
                If Not _Presets.Remove(Tuple.Create(stationId, presetName)) Then Return New BooleanResult(False, "No scheduling preset is stored with that name")
            End SyncLock
            Return New BooleanResult(True)
        End Function

        Public Function ReadDeckShiftsAsync(stationId As Integer, itemType As MediaItemTypes?, categoryNumber As Integer?, shiftType As ShiftTypeEnum?, silentMode As Boolean) As Task(Of List(Of CategoryDeckShifts))
            SyncLock _DeckShifts
                Return Task.FromResult(_DeckShifts.Where(Function(s) (Not itemType.HasValue OrElse s.ItemType = itemType.Value) AndAlso
                    (Not categoryNumber.HasValue OrElse s.CategoryNumber = categoryNumber.Value) AndAlso (Not shiftType.HasValue OrElse s.ShiftType = shiftType.Value)).ToList())
            End SyncLock
        End Function

        Public Function WriteDeckShiftsAsync(shifts As CategoryDeckShifts, silentMode As Boolean) As Task(Of Boolean)
            If shifts Is Nothing Then Return Task.FromResult(False)
            SyncLock _DeckShifts
                _DeckShifts.RemoveAll(Function(s) s.ItemType = shifts.ItemType AndAlso s.CategoryNumber = shifts.CategoryNumber AndAlso s.ShiftType = shifts.ShiftType)
                _DeckShifts.Add(shifts)
            End SyncLock
            Return Task.FromResult(True)
        End Function

#End Region

    End Class

End Namespace
