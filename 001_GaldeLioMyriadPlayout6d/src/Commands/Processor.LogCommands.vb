' Executes log commands for a station's playout log by choosing an action from the verb and taking
' its arguments from the parameter array. Element 0 of the parameter array is always a station id;
' it is resolved, opening the station if needed, and that station's shared playout log is what the
' unqualified "." calls inside the With block act on. The verbs copy one hour into another hour or
' station, delete an hour, remove or merge adverts over an hour range, auto-schedule a range, or
' set the chain type of every item in an hour. Each branch checks its own parameter count, parses
' its hours, and returns a PerformResult. Exceptions inside a branch are caught there and returned
' as a Failed result carrying the exception message.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadMediaEngineCore6

Namespace Commands
Partial Public Class Processor
    Inherits GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase

    'this routine handles LOG Commands and directs the command to any other procedures
    'as required
    '   objectVerb      the Command after the “.”
    '   parametersArray the array of parameters    
    Public Overrides Function HandleLogCommand(objectVerb As String, parametersArray() As String) As GaldeLio.MyriadPlayoutCore6.Commands.PerformResult
        ' Every return path below calls ExitMethod with a short reason first, so each exit leaves
        ' a matching trace entry for this EnterMethod.
        EnterMethod()

        If String.IsNullOrWhiteSpace(objectVerb) Then
            ExitMethod("failed, no Verb")
            Return New PerformResult(PerformResult.ResultEnum.NoVerb, My.Resources.CommandResources.NoVerbText)
        End If

        ' A null or empty parameter array is passed on as an empty station id rather than indexed,
        ' so the station lookup fails here instead of throwing an index error.
        Dim StationId As Integer = GetStationId(If(parametersArray Is Nothing OrElse parametersArray.Length = 0, "", parametersArray(0)), True) 'open the station if necessary
        If StationId < 0 Then
            'error should have already been reported
            ExitMethod("failed, no station ID or station not open")
            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, My.Resources.CommandResources.StationIdNotValidOrStationNotOpenText)
        End If

        ' This log belongs to the station named in element 0. In Copyhour it is the source log; in
        ' every other verb it is the log being changed.
        Dim ActualLog As MyriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(StationId, True)
        If ActualLog Is Nothing Then
            ExitMethod("failed, no Log")
            Return New PerformResult(PerformResult.ResultEnum.Failed, My.Resources.CommandResources.NoLogAvailableText)
        End If

        'decode the Verb, that is, which parameter are we adding to
        Dim Verb As LogCommandTypeEnum = Nothing
        ' The Boolean result is not checked and the match ignores case. A verb that does not parse
        ' leaves Verb at the enum's zero value. It is then handled by whichever case has that
        ' value, or, if none does, by the unknown-verb return at the end.
        [Enum].TryParse(objectVerb, True, Verb)

        ' Inside this block ".ReadItems", ".DeleteHourAsync" and similar calls go to ActualLog.
        ' The destination log in Copyhour is named explicitly as ToLog so it is never confused
        ' with the source.
        With ActualLog
            'scheduling related commands need parameters from here on
            If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                ExitMethod("failed, no parameters")
                Return New PerformResult(PerformResult.ResultEnum.NoParameters, My.Resources.GeneralResources.NoParametersText)
            End If

            ' Each case returns from inside its Try, so control only reaches the code after End
            ' Select when no case matched.
            Select Case Verb
                Case LogCommandTypeEnum.Copyhour
                    ' Expected order is station, source hour, destination station, destination
                    ' hour, and then an optional smooth-copy flag as a fifth element.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 4 Then
                        ExitMethod("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, My.Resources.SchedulingResources.LogCopyHourCommandNoParametersErrorText)
                    End If
                    Try
                        Dim FromLogHour As Date = ParseDate(parametersArray(1))
                        ' The destination station is resolved and opened before the source hour is
                        ' validated. A bad destination station is therefore reported even when the
                        ' source hour is also invalid.
                        Dim ToStationId As Integer = GetStationId(parametersArray(2), True)
                        If ToStationId < 0 Then
                            ExitMethod("failed, no destination station ID or station not open")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, My.Resources.SchedulingResources.LogCopyHourCommandInvalidStationErrorText)
                        End If
                        Dim ToLogHour As Date = ParseDate(parametersArray(3))

                        Dim UseSmoothCopy As Boolean = False
                        If parametersArray.Count >= 5 Then 'then see if we SmoothCopy is mentioned
                            ' Boolean.TryParse accepts "True" or "False" in any case. Any other
                            ' text sets UseSmoothCopy back to False, so smooth copy is only on
                            ' when asked for explicitly.
                            Boolean.TryParse(parametersArray(4), UseSmoothCopy)
                        End If

                        ' A failed ParseDate leaves the default Date, which compares equal to
                        ' Nothing. Invalid hours share the station error's result code, so only
                        ' the message text tells them apart.
                        If FromLogHour = Nothing Then
                            'error should have already been reported
                            ExitMethod("failed, invalid source Hour")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.SchedulingResources.InvalidParameterSourceloghourNotValidLogHour0Text, parametersArray(1)))
                        End If
                        ' Dropping the minutes, seconds and fractions keeps the hour boundary:
                        ' 14:37:12 becomes 14:00:00, matching the hour start the log looks up.
                        FromLogHour = FromLogHour.Date.AddHours(FromLogHour.Hour)

                        Dim ToLog As MyriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(ToStationId, True)
                        If ToLog Is Nothing Then
                            'error should have already been reported
                            ExitMethod("failed, invalid dest station")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.SchedulingResources.InvalidParameterDeststationidNotValidStation0Text, parametersArray(2)))
                        End If

                        If ToLogHour = Nothing Then
                            'error should have already been reported
                            ExitMethod("failed, invalid dest Hour")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.SchedulingResources.InvalidParameterDestloghourNotValidLogHour0Text, parametersArray(3)))
                        End If
                        ToLogHour = ToLogHour.Date.AddHours(ToLogHour.Hour)

                        ' Copying to the same hour is only refused when the station is also the
                        ' same. The same hour on a different station, or another hour on the same
                        ' station, is allowed.
                        If StationId = ToStationId AndAlso IsSameHour(FromLogHour, ToLogHour) Then
                            ExitMethod("failed, cannot copy the same hour to itself")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.SchedulingResources.CannotCopySameHourOnTopItself0Text, FromLogHour.ToString))
                        End If

                        'check that the destination hour does not already exist
                        Dim DestHourStartItem As ILog.HourStartItem = ToLog.ReadHourStartItem(ToLogHour.ToUniversalTime, True)
                        ' The lookup uses the destination hour converted to UTC, the same form
                        ' later passed to AddHour. The copy never overwrites or merges into an
                        ' existing hour.
                        If DestHourStartItem IsNot Nothing Then 'then the hour already exists
                            ExitMethod("failed, dest hour already exists")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(My.Resources.SchedulingResources.HourAlreadyExistInDestinationStation0Text, DestHourStartItem.ToString))
                        End If

                        'get the items to copy across
                        Dim FromLogItems As LogItems = .ReadItems(MyriadLog.GetSequenceWithHourStartIndex(FromLogHour.ToUniversalTime),
                                                                  MyriadLog.GetSequenceWithLastIndex(FromLogHour.ToUniversalTime), LogItemAdditionalInfoEnum.All, "", True)
                        ' The read spans from the sequence of the source hour's start to the last
                        ' index of that hour, with all additional item information loaded, so the
                        ' copied items carry their full details.
                        If FromLogItems Is Nothing OrElse FromLogItems.Count = 0 Then
                            ExitMethod("failed, source hour is empty")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(My.Resources.SchedulingResources.SourceHourEmptyFor0Text, FromLogHour.ToString))
                        End If

                        'run through the items and fix the timing
                        Dim AdjustedToLogHour As Date = ToLogHour.ToUniversalTime()
                        ' This holds the reference time of the most recent ready autostart cue
                        ' that was kept, and is Nothing while no run of such cues is in progress.
                        ' It is compared against source-hour times, because the retiming further
                        ' down runs after this check for each item.
                        Dim PreviousTopAutoStart As Date = Nothing
                        ' Iterating a separate list lets FromLogItems.Remove run inside the loop
                        ' without disturbing the enumeration.
                        For Each Item As LogItem In FromLogItems.ToList
                            With Item
                                'clear the playing state from the copied item
                                .ItemSequence = Nothing
                                ' These resets make the copy look like a fresh, unplayed entry in
                                ' the destination hour. Nothing about the source playback is
                                ' carried over.
                                .PlayedDateTime = Nothing
                                .PlayedLength = TimeSpan.Zero
                                .PlayedLocation = 0
                                .PlayingState = LogItemPlayingStateEnum.NotPlaying
                                .PlayingLocation = 0
                                .AutoTrimMode = LogItem.AutoTrimModeEnum.None
                                .AutoTrim = TimeSpan.Zero
                                .AutoTrimPlayRate = 1.0
                                ' Only the Played bit is cleared. Any other status bits on the
                                ' item are kept.
                                .ItemStatus = .ItemStatus And Not LogItemStatusEnum.Played
                                ' The created time uses local Now, while the reference times below
                                ' are in UTC.
                                .CreatedDateTime = Now
                                .LastEditLocationId = Nothing
                                .LastMajorEditAction = Nothing

                                Select Case Item.ItemType
                                    Case MyriadItemTypes.AutoStartCue
                                        'if turning off suppression then remove any suppressed autostart cues if they have the same reference time as
                                        'the previously found top most autostart cue
                                        If UseSmoothCopy Then
                                            ' This is an exact equality test, not a flag test. It
                                            ' is true only when ReadyToPlay is the whole status
                                            ' after the Played bit was cleared above.
                                            If Item.ItemStatus = LogItemStatusEnum.ReadyToPlay Then
                                                ' Worked case: three ready autostart cues in a row,
                                                ' all with reference 14:30:00. The first is recorded
                                                ' here and emptied. The second and third match it
                                                ' and are removed, leaving one empty cue for that
                                                ' time.
                                                If PreviousTopAutoStart = Nothing OrElse Item.ReferenceDateTimeUtc <> PreviousTopAutoStart Then
                                                    PreviousTopAutoStart = Item.ReferenceDateTimeUtc 'record this one as the top one

                                                    'ideally the item should be replaced with an error event but it is much simpler for now to
                                                    'revert it to being empty of material
                                                    Item.ItemStatus = LogItemStatusEnum.Empty
                                                    ' Emptying the cue removes its media, title,
                                                    ' artists, information fields, offsets, volume
                                                    ' points and length. Its slot and reference time
                                                    ' stay in the copied hour.
                                                    Item.MediaId = 0
                                                    Item.ItemTitle = ""
                                                    Item.ItemTitleId = 0
                                                    Item.Artists.Clear()
                                                    ' Information and InformationString are indexed 1 to
                                                    ' 6 here, and each entry is cleared.
                                                    For Index As Integer = 1 To 6
                                                        Item.Information(Index) = 0.0
                                                        Item.InformationString(Index) = ""
                                                    Next
                                                    Item.StartOffset = Nothing
                                                    Item.ExtroOffset = TimeSpan.Zero
                                                    Item.VolumePoints = New List(Of MediaVolumePoint)
                                                    Item.ActualLength = TimeSpan.Zero
                                                ElseIf Item.ReferenceDateTimeUtc = PreviousTopAutoStart Then
                                                    'this autostart has the same reference time so remove it
                                                    FromLogItems.Remove(Item)
                                                End If
                                            Else
                                                ' An autostart cue that is not exactly ReadyToPlay
                                                ' ends the current run. A later ready cue with the
                                                ' same time is then treated as a new top cue rather
                                                ' than removed.
                                                PreviousTopAutoStart = Nothing
                                            End If
                                        End If
                                    ' Any other item type also ends the run. Same-time autostart
                                    ' cues are only collapsed while they are adjacent in the
                                    ' source order.
                                    Case Else
                                        'this will effectively stop removing suppressed cues until the next autostart is found
                                        PreviousTopAutoStart = Nothing
                                End Select

                                ' This retiming step still runs for an item removed just above.
                                ' That item is no longer in FromLogItems, so it does not reach
                                ' AddHour.
                                Select Case Item.ItemType
                                    Case MyriadItemTypes.FullMedia, MyriadItemTypes.AutoStartCue, MyriadItemTypes.Voicetrack, MyriadItemTypes.Traffic, MyriadItemTypes.AudioMedia
                                        ' Only the minute, second and millisecond of the original
                                        ' time are kept; the source hour is replaced by the
                                        ' destination hour. Example: an item at 14:37:12.500 UTC
                                        ' copied to the 09:00 UTC hour becomes 09:37:12.500.
                                        .ReferenceDateTimeUtc = AdjustedToLogHour.Add(New TimeSpan(0, 0, .ReferenceDateTimeUtc.Minute, .ReferenceDateTimeUtc.Second, .ReferenceDateTimeUtc.Millisecond))
                                    ' Stop player items keep their original time. Under smooth
                                    ' copy only the soft-stop bit is cleared, and other flags stay
                                    ' as they were.
                                    Case MyriadItemTypes.AutoStopPlayer
                                        If UseSmoothCopy Then
                                            'force the stop to be hard to ensure there is no risk in the time after a suppressed autostart
                                            .ItemFlags = .ItemFlags And Not LogItemFlagsEnum.AutoStopSoft
                                        End If
                                    ' Item types not listed keep their reference times from the
                                    ' source hour unchanged.
                                    Case Else
                                        'do not change the times
                                End Select
                            End With
                        Next

                        ' The description passed with the new hour names the source station and
                        ' the source hour in local form. It reads StationInfo from ActualLog, not
                        ' from ToLog.
                        Dim Result As Boolean = ToLog.AddHour(AdjustedToLogHour, FromLogItems, True, String.Format(My.Resources.GeneralResources.CopiedFromText, .StationInfo.ToString, FromLogHour.ToString()), True, True)
                        ExitMethod("result: " + Result.ToString)
                        ' A failed AddHour is reported as Failed with no message text, because
                        ' only the Boolean comes back.
                        Return New PerformResult(If(Result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))

                    Catch ex As Exception
                        ExitMethod("failed, exception:" + ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                    End Try

                ' Expected order is station, then the hour to delete.
                Case LogCommandTypeEnum.Deletehour
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ExitMethod("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, My.Resources.CommandResources.NoParametersStationIdLoghourText)
                    End If

                    'get the first parameter which is the hour to delete
                    Try
                        ' Unlike the other verbs, this hour is not cut down to the whole hour
                        ' before use. It is converted to UTC exactly as parsed.
                        Dim LogHour As Date = ParseDate(parametersArray(1))
                        If LogHour = Nothing Then
                            ExitMethod("failed, invalid log Hour")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.InvalidParameterLoghourNotValidLogHourText, parametersArray(1)))
                        End If
                        ' GetAwaiter().GetResult blocks this thread until the deletion finishes. A
                        ' fault surfaces as the task's own exception, which the Catch below turns
                        ' into a Failed result.
                        Dim Result As Boolean = .DeleteHourAsync(LogHour.ToUniversalTime, Nothing, MyriadLog.DeleteHoursParams.DeleteHoursReasonEnum.Unknown, True).GetAwaiter.GetResult
                        ExitMethod("result: " + Result.ToString)
                        Return New PerformResult(If(Result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))

                    Catch ex As Exception
                        ExitMethod("failed, exception:" + ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                    End Try

                Case LogCommandTypeEnum.Removeadverts
                    ' Expected order is station, start hour and end hour. Removeadverts,
                    ' Mergeadvertlog and Autoschedule all validate these three in the same way.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ExitMethod("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, My.Resources.CommandResources.NoParametersStationIdStartLogHourEndLogHourText)
                    End If
                    Try
                        ' Both hours are parsed before either is checked, so an invalid start is
                        ' reported even when the end is also invalid.
                        Dim StartLogHour As Date = ParseDate(parametersArray(1))
                        Dim EndLogHour As Date = ParseDate(parametersArray(2))
                        If StartLogHour = Nothing Then
                            ExitMethod("failed, invalid start Hour")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.InvalidParameterStartloghourNotValidLogHour0Text, parametersArray(1)))
                        End If
                        ' Truncating both ends makes the range whole hours. Example: start 10:45
                        ' and end 10:05 both become 10:00, so the check below passes and the range
                        ' is that single hour.
                        StartLogHour = StartLogHour.Date.AddHours(StartLogHour.Hour)
                        If EndLogHour = Nothing Then
                            ExitMethod("failed, invalid end Hour")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.InvalidParameterEndloghourNotValidLogHourText, parametersArray(2)))
                        End If
                        EndLogHour = EndLogHour.Date.AddHours(EndLogHour.Hour)

                        ' Start and end may be equal, which selects one hour. Only a start later
                        ' than the end is refused.
                        If StartLogHour > EndLogHour Then
                            ExitMethod("failed, start hour is after end")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.CannotUseStartLoghourAfterEndLoghourText, StartLogHour.ToString, EndLogHour.ToString))
                        End If

                        ' The range goes to the log in UTC, tagged with the log-command schedule
                        ' reason. The call is awaited synchronously, like the other async log
                        ' calls here.
                        Dim Result As MyriadLog.RemoveAdvertsResult = .RemoveAdvertsAsync(New MyriadLog.RemoveAdvertsParams(StartLogHour.ToUniversalTime, EndLogHour.ToUniversalTime,
                                                                                            True, Nothing, ScheduleReasonEnum.LogCommand),
                                                                                          Nothing, True).GetAwaiter.GetResult
                        ExitMethod("result: " + Result.ToString)
                        ' Only the Success member decides the result code. The full result is
                        ' written to the trace through its ToString but is not returned to the
                        ' caller.
                        Return New PerformResult(If(Result.Success, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))

                    Catch ex As Exception
                        ExitMethod("failed, exception:" + ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                    End Try

                Case LogCommandTypeEnum.Mergeadvertlog
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ExitMethod("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, My.Resources.CommandResources.NoParametersStationIdStartLogHourEndLogHourText)
                    End If
                    Try
                        Dim StartLogHour As Date = ParseDate(parametersArray(1))
                        Dim EndLogHour As Date = ParseDate(parametersArray(2))
                        If StartLogHour = Nothing Then
                            ExitMethod("failed, invalid start Hour")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.InvalidParameterStartloghourNotValidLogHour0Text, parametersArray(1)))
                        End If
                        StartLogHour = StartLogHour.Date.AddHours(StartLogHour.Hour)
                        If EndLogHour = Nothing Then
                            ExitMethod("failed, invalid end Hour")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.InvalidParameterEndloghourNotValidLogHourText, parametersArray(2)))
                        End If
                        EndLogHour = EndLogHour.Date.AddHours(EndLogHour.Hour)

                        If StartLogHour > EndLogHour Then
                            ExitMethod("failed, start hour is after end")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.CannotUseStartLoghourAfterEndLoghourText, StartLogHour.ToString, EndLogHour.ToString))
                        End If

                        ' The merge result's report string is used both for the trace and as the
                        ' returned message, whether the merge succeeded or failed.
                        Dim Result As MyriadLog.MergeAdvertLogResult = .MergeAdvertLogAsync(New MyriadLog.MergeAdvertLogsParams(StartLogHour.ToUniversalTime, EndLogHour.ToUniversalTime,
                                                                                                                               True, Nothing, ScheduleReasonEnum.LogCommand),
                                                                                            MyriadLog.ImportLogReportingEnum.None, Nothing).GetAwaiter.GetResult
                        Dim Success As Boolean = Result.Success
                        ExitMethod("result: " + Result.GetResultsString)
                        ' This is the only verb that returns its outcome text on success as well
                        ' as on failure.
                        Return New PerformResult(If(Success, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed), Result.GetResultsString)

                    Catch ex As Exception
                        ExitMethod("failed, exception:" + ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                    End Try

                Case LogCommandTypeEnum.Autoschedule  '.LOG.Autoschedule
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ExitMethod("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, My.Resources.CommandResources.NoParametersStationIdStartLogHourEndLogHourText)
                    End If
                    Try
                        Dim StartLogHour As Date = ParseDate(parametersArray(1))
                        Dim EndLogHour As Date = ParseDate(parametersArray(2))
                        If StartLogHour = Nothing Then
                            ExitMethod("failed, invalid start Hour")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.InvalidParameterStartloghourNotValidLogHour0Text, parametersArray(1)))
                        End If
                        StartLogHour = StartLogHour.Date.AddHours(StartLogHour.Hour)
                        If EndLogHour = Nothing Then
                            ExitMethod("failed, invalid end Hour")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.InvalidParameterEndloghourNotValidLogHourText, parametersArray(2)))
                        End If
                        EndLogHour = EndLogHour.Date.AddHours(EndLogHour.Hour)

                        If StartLogHour > EndLogHour Then
                            ExitMethod("failed, start hour is after end")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.CannotUseStartLoghourAfterEndLoghourText, StartLogHour.ToString, EndLogHour.ToString))
                        End If

                        ' The scheduler is built for the station from element 0, so Autoschedule
                        ' only ever schedules the log of the command's own station.
                        Dim AutoSchedule As New AutoSchedule(My.Application.MyriadDatabase, StationId, Nothing)
                        ' The processor passes itself to the scheduler together with the UTC
                        ' range. Silent mode is set, and the current user is read through a
                        ' null-conditional so a missing application object gives Nothing instead
                        ' of throwing.
                        Dim Result As Boolean = AutoSchedule.AutoSchedule(New AutoSchedule.AutoScheduleParams(Me, StartLogHour.ToUniversalTime, EndLogHour.ToUniversalTime,
                                                                                                              ScheduleReasonEnum.LogCommand, Nothing, Nothing) With {.SilentMode = True, .CurrentUser = My.Application?.CurrentUser}).SchedulingResult
                        ExitMethod("result: " + Result.ToString)
                        Return New PerformResult(If(Result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))

                    Catch ex As Exception
                        ExitMethod("failed, exception:" + ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                    End Try

                Case LogCommandTypeEnum.SetHourChainType
                    ' Expected order is station, hour, and then the chain type name.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ExitMethod("failed, no parameters")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, My.Resources.CommandResources.NoParametersStationIdLoghourChaintypeText)
                    End If

                    Try
                        Dim LogHour As Date = ParseDate(parametersArray(1))
                        If LogHour = Nothing Then
                            ExitMethod("failed, invalid log Hour")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.InvalidParameterLoghourNotValidLogHourText, parametersArray(1)))
                        End If

                        Dim ChainType As LogItemChainTypeEnum = Nothing
                        ' The name is matched to the enum ignoring case. Enum.TryParse also
                        ' accepts a numeric string, even one matching no named value.
                        If System.Enum.TryParse(parametersArray(2), True, ChainType) = False Then
                            ExitMethod("failed, invalid chainType")
                            Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, String.Format(My.Resources.CommandResources.InvalidParameterChaintypeMustBeStopOrAutoSuppliedColonText, parametersArray(2)))
                        End If

                        ' The chain type is validated before the hour is truncated and looked up,
                        ' so a bad chain type is reported without touching the log.
                        LogHour = LogHour.Date.AddHours(LogHour.Hour)
                        ' The hour must already exist. Its start item provides the sequence base
                        ' and reference used to address every item in that hour.
                        Dim HourStartItem As ILog.HourStartItem = .ReadHourStartItem(LogHour.ToUniversalTime, True)
                        If HourStartItem Is Nothing Then
                            ExitMethod("failed, hour not found")
                            Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(My.Resources.CommandResources.LogHourCouldNotFoundText, LogHour))
                        End If
                        ' The whole hour is changed in one call through the log, and the Boolean
                        ' it returns decides Success or Failed.
                        Dim Result As Boolean = .SetAllItemsInHourChainTypeAsync(New LogItemSequence(HourStartItem.SequenceBase, 0, HourStartItem.Reference),
                                                                                 ChainType, True).GetAwaiter.GetResult
                        ExitMethod("result: " + Result.ToString)
                        Return New PerformResult(If(Result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))

                    Catch ex As Exception
                        ExitMethod("failed, exception:" + ex.Message)
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(My.Resources.CommandResources.ExceptionColon0Text, ex.Message))
                    End Try

            End Select

            ' This is only reached when the parsed verb matched none of the cases above. The
            ' original verb text is echoed back in the message.
            ExitMethod("failed, unknown command")
            Return New PerformResult(PerformResult.ResultEnum.UnknownVerb, String.Format(My.Resources.CommandResources.InvalidVerbColonText, objectVerb))

        End With
    End Function

End Class
End Namespace
