' Carries out remote QAE commands for a playout station: a verb string picks the action and a
' string array carries its arguments. Every command shares one validation path, which resolves the
' station from the first parameter, requires that station to have a QAE, and requires at least one
' parameter. The Select Case then reads further command-specific parameters, checks the QAE state
' or item, and calls the QAE. Each branch turns the outcome into a PerformResult, where
' ResultEnum.None means success and a failure carries a localised message.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands

    Partial Public Class Processor
        Inherits ProcessorBase

        ''' <summary>
        ''' Returns without throwing for bad input: each rejected case returns a PerformResult with
        ''' a specific ResultEnum and message. Parameter 0 is the station, and parameters from index
        ''' 1 on depend on the verb. Item indexes arrive 1-based and are converted to 0-based before
        ''' use.
        ''' </summary>
        Public Overrides Async Function HandleQaeCommandAsync(ByVal objectVerb As String, ByVal parametersArray As String()) As Task(Of PerformResult)
            ___BRDebug.EnterMethod2(DebugMode.ConsoleOnly, "")

            ' A blank or whitespace verb is rejected before any station lookup.
            If String.IsNullOrWhiteSpace(objectVerb) Then
                ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, no Verb")
                Return New PerformResult(PerformResult.ResultEnum.NoVerb, MyriadPlayoutCore6.My.Resources.CommandResources.NoVerbText)
            End If

            '---- First parameter is always the station ID, if not specified then assume current active station ----
            Dim activeStation = GetActiveStation(If(parametersArray Is Nothing OrElse parametersArray.Count = 0, "", parametersArray(0)))
            ' When the array is Nothing or empty, an empty string is passed to GetActiveStation,
            ' so what happens next depends on what that method returns for "". A Nothing result
            ' stops here.
            If activeStation Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, no station ID or station not open")
                Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, MyriadPlayoutCore6.My.Resources.CommandResources.StationIdNotValidOrStationNotOpenText)
            End If

            ' Every case below uses the QAE, so a station without one fails here rather than
            ' inside a case.
            If activeStation.Qae Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, no Qae")
                Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.NoQaeAvailableText)
            End If

            '---- Get the verb ----
            Dim verb As QaeCommandTypeEnum = Nothing
            ' Parsing ignores case and its return value is not checked. A verb that does not parse
            ' leaves verb at the enum's zero value, so it goes to whichever case has that value,
            ' or to Case Else if no member is zero.
            [Enum].TryParse(objectVerb, True, verb)

            '---- Get the objectId ----
            Dim qae = activeStation.Qae

            '---- Get the parameters ----
            If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                ' This runs after the station lookup, so an empty array only gets here if
                ' GetActiveStation("") returned a station. From this point parametersArray holds
                ' at least one element.
                ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, no parameters")
                Return New PerformResult(PerformResult.ResultEnum.NoParameters, Localisation.My.Resources.GeneralResources.NoParametersText)
            End If

            ' Each case returns, so only one branch runs per call.
            Select Case verb

                ' Takes parameter 1 as the mode name and an optional parameter 2 as a "start after
                ' current" flag.
                Case QaeCommandTypeEnum.ChangeMode
                    If parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, Localisation.My.Resources.GeneralResources.NoParametersText)
                    End If
                    Dim mode As MyriadDatabaseCore6.DbCoreShared.QaeModeEnum = Nothing
                    ' Parsing ignores case, so "live" and "Live" both match. A failed parse
                    ' returns a message that lists the valid mode names.
                    If Not [Enum].TryParse(parametersArray(1), True, mode) Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, invalid mode: " & parametersArray(1))
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.QaeInvalidQaeModeValidValuesAreColonText, GetValidQaeModesString()))
                    End If

                    Dim newStartSequence As LogItemSequence
                    ' A running QAE restarts from the item it is playing. A stopped QAE starts
                    ' from the log item last highlighted.
                    If qae.QaeState.IsRunning Then
                        newStartSequence = qae.QaeState.MainItemSequence
                    Else
                        newStartSequence = activeStation.Qae.LastHighlightedLogItemSequence
                    End If

                    ' The change is sent as automatic and silent, and it does not take on-air
                    ' control by force.
                    Dim changeModeParams As New IQae.ChangeModeParams
                    changeModeParams.StartSequence = newStartSequence
                    changeModeParams.NewMode = mode
                    changeModeParams.Reason = IQae.ChangeModeReasonEnum.Automatic
                    changeModeParams.ForceTakeOnAirControl = False
                    changeModeParams.SilentMode = True
                    '
                    If parametersArray.Length >= 3 Then
                        ' PromptStartAfterCurrent is set to False only when a third parameter is
                        ' present. Without one, the property keeps whatever default
                        ' ChangeModeParams gives it.
                        changeModeParams.PromptStartAfterCurrent = False
                        Dim startAfterCurrent As Boolean = False
                        ' Boolean.TryParse accepts only "True" or "False", in any case. Any other
                        ' text, such as "1" or "yes", leaves the flag False.
                        Boolean.TryParse(parametersArray(2), startAfterCurrent)
                        If startAfterCurrent Then
                            ' Takes the playing or finishing player with the longest
                            ' RemainingTimeToExtro, which is the one that reaches its extro last.
                            ' For example, with 5 s and 40 s left, the 40 s player is chosen.
                            ' Players with MediaId -99 are left out.
                            Dim audioPlayer = qae.MediaEngine.MediaPlayers.Players.Values _
                            .Where(Function(p) (p.State.Status = MediaPlayerState.StatusEnum.Playing OrElse p.State.Status = MediaPlayerState.StatusEnum.Finishing) AndAlso p.MediaId <> -99) _
                            .OrderByDescending(Function(p) p.State.RemainingTimeToExtro) _
                            .Select(Function(p) p).FirstOrDefault
                            '
                            If audioPlayer IsNot Nothing Then
                                ' When no player matches, StartAfterItemInPlayer is left unset and
                                ' the change goes ahead without it.
                                changeModeParams.StartAfterItemInPlayer = audioPlayer.Reference
                            End If
                        End If
                    End If

                    '---- Now change the mode ----
                    Dim result = Await qae.ChangeModeAsync(changeModeParams)

                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "result: " & result.ToString)
                    ' The Boolean from ChangeModeAsync becomes None on True or Failed on False.
                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case QaeCommandTypeEnum.ToggleMode
                    ' result is fixed at True, so this reports success whenever ToggleModeAsync
                    ' completes without throwing.
                    Dim result = True
                    Await qae.ToggleModeAsync().ConfigureAwait(False)
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "result: " & result.ToString)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case QaeCommandTypeEnum.GoPressed
                    ' The press is marked as automatic, not manual. Its Boolean result decides
                    ' success.
                    Dim result = Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Automatic).ConfigureAwait(False)
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "result: " & result.ToString)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case QaeCommandTypeEnum.FillToNow
                    ' Fill-to-now only applies while the QAE is running. A stopped QAE returns the
                    ' NoParameters code with a not-running message.
                    If Not qae.QaeState.IsRunning Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "QAE is not running")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.QaeNotRunningText)
                    End If

                    Dim result = True
                    ' The argument True is passed to the cue check. Success is reported whenever
                    ' the call completes without throwing.
                    Await qae.CheckEnoughMediaItemsFullyCuedAsync(True).ConfigureAwait(False)
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "result: " & result.ToString)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case QaeCommandTypeEnum.ChangeItemChainType
                    ' Needs parameter 1 as a 1-based item index and parameter 2 as the chain type
                    ' name.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidItemindexEndingText)
                    End If
                    '
                    Dim chainType As LogItemChainTypeEnum = LogItemChainTypeEnum.XXX
                    ' The XXX initial value is replaced by TryParse. A failed parse is rejected
                    ' just below, so XXX never reaches the QAE.
                    Dim ok = [Enum].TryParse(parametersArray(2), True, chainType)
                    '
                    If Not ok Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, invalid chain: " & parametersArray(2))
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.QaeInvalidChainValidValuesAreColonText, GetValidLogItemChainTypesString()))
                    End If

                    ' Emptiness is checked before the index, so an empty QAE returns the
                    ' "currently empty" message and not a range error.
                    If Not qae.ActiveItems.ItemsCount > 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, nothing currently in qae")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeCurrentlyEmptyText)
                    End If

                    ' Val reads the leading number, and the Double is converted to Integer. For
                    ' example, "3" gives index 2, and text such as "abc" gives 0 - 1 = -1, which
                    ' fails the range check.
                    Dim itemIndex As Integer = Val(parametersArray(1)) - 1
                    ' Valid indexes run from 0 to ItemsCount - 1. With 3 items, an input of "4"
                    ' gives index 3 and is rejected. The message shows the count as the upper
                    ' 1-based limit.
                    If Not IsInRange(itemIndex, 0, qae.ActiveItems.ItemsCount - 1) Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not a valid itemIndex")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.ItemIndexNotValidCurrentValidValues1To0Text, qae.ActiveItems.ItemsCount))
                    End If
                    '
                    Dim item As QaeBaseItem = qae.ActiveItems.QaeItems(itemIndex)
                    ' Only items with a log item, a non-zero Reference and a chain type can be
                    ' changed. Other entries, such as ones with no LogItem, are rejected here.
                    If item.LogItem Is Nothing OrElse item.LogItem.Reference = 0 OrElse Not item.HasChainType Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not an item that can have the chain type changed")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeItemChainTypeCannotBeChangedText)
                    End If

                    ' The QAE gets the item object itself, not its index.
                    Dim result = Await qae.ChangeItemChainTypeAsync(item, chainType).ConfigureAwait(False)
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "result: " & result.ToString)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case QaeCommandTypeEnum.ToggleItemChainType
                    ' Uses the same index and item checks as ChangeItemChainType, but takes no
                    ' chain type parameter because the QAE picks the next type.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidItemindexText)
                    End If

                    If Not qae.ActiveItems.ItemsCount > 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, nothing currently in qae")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeCurrentlyEmptyText)
                    End If

                    Dim itemIndex As Integer = Val(parametersArray(1)) - 1
                    If Not IsInRange(itemIndex, 0, qae.ActiveItems.ItemsCount - 1) Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not a valid itemIndex")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.ItemIndexNotValidCurrentValidValues1To0Text, qae.ActiveItems.ItemsCount))
                    End If
                    '
                    Dim item As QaeBaseItem = qae.ActiveItems.QaeItems(itemIndex)
                    If item.LogItem Is Nothing OrElse item.LogItem.Reference = 0 OrElse Not item.HasChainType Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not an item that can have the chain type toggled")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.ItemChainTypeCannotBeToggledText)
                    End If

                    ' Success is the Boolean returned by ToggleItemChainTypeAsync.
                    Dim result = Await qae.ToggleItemChainTypeAsync(item).ConfigureAwait(False)
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "result: " & result.ToString)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case QaeCommandTypeEnum.DumpItem
                    ' Needs parameter 1 as a 1-based item index. Parameter 2 is an optional dump
                    ' type.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidItemindexText)
                    End If

                    If Not qae.ActiveItems.ItemsCount > 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, nothing currently in qae")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeCurrentlyEmptyText)
                    End If

                    Dim itemIndex As Integer = Val(parametersArray(1)) - 1
                    If Not IsInRange(itemIndex, 0, qae.ActiveItems.ItemsCount - 1) Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not a valid itemIndex")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.ItemIndexNotValidCurrentValidValues1To0Text, qae.ActiveItems.ItemsCount))
                    End If
                    '
                    Dim item As QaeBaseItem = qae.ActiveItems.QaeItems(itemIndex)
                    ' The chain-type requirement does not apply here. Any item with a log item and
                    ' a non-zero Reference can be dumped.
                    If item.LogItem Is Nothing OrElse item.LogItem.Reference = 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not a dumpable item")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeItemNotDumpableText)
                    End If
                    '
                    Dim dumpType As QaeBase.DumpTypeEnum = Nothing
                    If parametersArray.Count >= 3 Then
                        ' Parsing ignores case and its result is not checked. A missing or
                        ' unparsable dump type leaves dumpType at the enum's zero value.
                        [Enum].TryParse(parametersArray(2), True, dumpType)
                    End If
                    '
                    Dim result = Await qae.DumpItemAsync(itemIndex, dumpType, True).ConfigureAwait(False)
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "result: " & result.ToString)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case QaeCommandTypeEnum.FadeCompletingItems
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidFadedurationText)
                    End If
                    '
                    Dim fadeDurationInSecs As Double = Val(parametersArray(1))
                    ' Zero, negative and non-numeric durations are all rejected, because each
                    ' reads as a value of 0 or less.
                    If fadeDurationInSecs <= 0 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not a valid fadeDuration")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeNotValidFadeDurationMustBeGreaterThanZeroText)
                    End If
                    '
                    Dim result = True
                    ' The fade call is not awaited and returns nothing, so success is reported
                    ' once it is started.
                    qae.FadeAllCompletingItems(TimeSpan.FromSeconds(fadeDurationInSecs))
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "result: " & result.ToString)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case QaeCommandTypeEnum.CloseCompletingItems
                    ' The earlier parameter check already makes sure there is at least one
                    ' element, so only the station ID is needed here.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationIdText)
                    End If
                    '
                    Dim result = True
                    ' Success is reported unconditionally once the close call returns.
                    qae.CloseAllCompletingItems()
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "result: " & result.ToString)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case QaeCommandTypeEnum.QueryStatus
                    ' The status carries the station ID and the current QAE mode. It is sent back
                    ' as JSON in the result's data argument, with an empty message.
                    Dim status As New QaeStatusResult(activeStation.StationInfo.StationId)
                    status.Mode = qae.QaeState.Mode
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "success")
                    Return New PerformResult(PerformResult.ResultEnum.None, "", Newtonsoft.Json.JsonConvert.SerializeObject(status))

                Case QaeCommandTypeEnum.QueryMode
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "success")
                    ' The mode is returned as its numeric enum value, not its name.
                    Return New PerformResult(PerformResult.ResultEnum.None, "", CInt(qae.QaeState.Mode))

                Case QaeCommandTypeEnum.RequestSmartTransferToLocation
                    ' Needs parameter 1 as the destination location ID.
                    If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, not enough params")
                        Return New PerformResult(PerformResult.ResultEnum.NoParameters, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredStationidDestinationlocationidText)
                    End If

                    ' Val reads the ID as a Double, and CInt then rounds it to an Integer for the
                    ' database lookup.
                    Dim locationId As Double = Val(parametersArray(1))
                    ' A transfer can only be requested while log playback is running and this QAE
                    ' holds on-air control. Both are checked before the database is read.
                    If Not qae.QaeState.IsRunning Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, Log Playback is not running")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeLogPlaybackNotRunningText)
                    End If
                    '
                    If Not qae.OnAirControl.IsController Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, Does not have OnAir Control")
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeDoesNotHaveOnAirControlText)
                    End If

                    ' The location is read from the application database with the extra argument
                    ' True. A Nothing result means the location was not found.
                    Dim destinationLocitionInfo = Await My.Application.MyriadDatabase.ReadLocationInfoAsync(CInt(locationId), True)
                    If destinationLocitionInfo Is Nothing Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, Destination Location not found")
                        Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, MyriadPlayoutCore6.My.Resources.CommandResources.QaeDestinationLocationNotFoundText)
                    End If

                    ' Both a missing location and a location without smart transfer return the
                    ' StationIdNotValidOrStationNotOpen code, but each has its own message.
                    If Not destinationLocitionInfo.HasQaeSmartTransferMode Then
                        ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, Destination Location is not configured for Smart Transfer")
                        Return New PerformResult(PerformResult.ResultEnum.StationIdNotValidOrStationNotOpen, MyriadPlayoutCore6.My.Resources.CommandResources.QaeDestinationLocationNotConfiguredForSmartTransferText)
                    End If
                    '
                    Dim result = Await qae.RequestSmartTransferToLocationAsync(destinationLocitionInfo, True)

                    ' The Boolean from RequestSmartTransferToLocationAsync decides success.
                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case QaeCommandTypeEnum.CancelSmartTransfer
                    ' Cancelling needs only the station parameter and does no state check here.
                    ' The Boolean from CancelSmartTransferAsync decides success.
                    Dim result = Await qae.CancelSmartTransferAsync()

                    Return New PerformResult(If(result, PerformResult.ResultEnum.None, PerformResult.ResultEnum.Failed))

                Case Else
                    ' Verbs that parse but have no branch end up here too, and the reply includes
                    ' the verb text as received.
                    ___BRDebug.ExitMethod2(DebugMode.ConsoleOnly, "failed, unknown command")
                    Return New PerformResult(PerformResult.ResultEnum.UnknownVerb, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidVerbColonText, objectVerb))
            End Select

        End Function

    End Class

End Namespace
