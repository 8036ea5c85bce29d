' Translates text command lines into actions on the playout engine. LOG and DASHBOARD commands act
' on the queue of the first active station, PLAYER commands drive one media player chosen by
' number, and IC or INSTANTCART commands fire or cue a favourite by its index. Matching is by
' case-insensitive prefix, tried in that order. The first branch that reaches an outcome returns a
' PerformResult with a result code and, on failure, a localised message. Text that falls through
' every branch, including a LOG command when no station queue exists, ends at the final Else as an
' unknown command.
Option Strict On
Option Explicit On
Option Infer Off
Imports GaldeLio.Common6.Localised
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Namespace Commands
Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Commands that need the station queue first check that its state reports running, so an
    ''' offline engine gives FailedStationOffAirOrAudioEngineOffline rather than a plain failure;
    ''' later checks then narrow the failure to a specific message.
    ''' </summary>
    Public Overrides Async Function HandleLegacyCommandAsync(commandLine As String, commandCaption As String, reason As String) As Task(Of PerformResult)
        ' Only checked in debug builds; in release a Nothing line still reaches
        ' IsNullOrWhiteSpace, which treats it as blank and returns FailedIllegalParameter.
        Debug.Assert(Not commandLine Is Nothing)

        If String.IsNullOrWhiteSpace(commandLine) Then
            Return New PerformResult(PerformResult.ResultEnum.FailedIllegalParameter, MyriadPlayoutCore6.My.Resources.CommandResources.LegacyCommandNoCommandLineText)
        End If

        ' Takes the first entry of ActiveStations.Values, or Nothing when there are none; the
        ' null-conditional below then skips the whole LOG block, so LOG commands fall through to
        ' the unknown-command result.
        Dim asi As ActiveStationInfo = My.Application.ActiveStations.Values.FirstOrDefault
        If asi?.Qae IsNot Nothing Then                          'if no QAE then next function will get effect on primary station
            With asi.Qae
                If commandLine.StartsWith("LOG GO", StringComparison.InvariantCultureIgnoreCase) Then
                    ' The outcome reflects only the boolean from GoPressedAsync; unlike the other
                    ' LOG commands, no running-state check precedes it.
                    Dim result As Boolean = Await .GoPressedAsync(GaldeLio.MyriadPlayoutCore6.QnxtAudioEngine.QaeGoReasonEnum.GoButtonPressed).ConfigureAwait(False)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                ElseIf commandLine.StartsWith("LOG DUMPCURRENT", StringComparison.InvariantCultureIgnoreCase) OrElse commandLine.StartsWith("DASHBOARD DUMPCURRENT", StringComparison.InvariantCultureIgnoreCase) Then
                    If .QaeState Is Nothing OrElse Not .QaeState.IsRunning Then
                        Return New PerformResult(PerformResult.ResultEnum.FailedStationOffAirOrAudioEngineOffline, MyriadPlayoutCore6.My.Resources.CommandResources.QaeNotRunningText)
                    End If
                    If .ActiveItems.ItemsCount <= 0 Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeCurrentlyEmptyText)
                    End If
                    Dim qaeItemIndex As Integer = 0
                    If Not IsInRange(qaeItemIndex, 0, .ActiveItems.ItemsCount - 1) Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.NotValidQaeItemindexText)
                    End If
                    ' An item counts as dumpable only when it has a log item with a nonzero
                    ' Reference; otherwise QaeItemNotDumpableText is returned without calling
                    ' DumpItemAsync.
                    If .ActiveItems.QaeItems.Item(qaeItemIndex).LogItem Is Nothing OrElse .ActiveItems.QaeItems.Item(qaeItemIndex).LogItem.Reference = 0 Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeItemNotDumpableText)
                    End If
                    Dim result As Boolean = Await .DumpItemAsync(qaeItemIndex, QaeBase.DumpTypeEnum.Dump, True).ConfigureAwait(False)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                ElseIf commandLine.StartsWith("LOG DUMPNEXT", StringComparison.InvariantCultureIgnoreCase) OrElse commandLine.StartsWith("DASHBOARD DUMPNEXT", StringComparison.InvariantCultureIgnoreCase) Then
                    If .QaeState Is Nothing OrElse Not .QaeState.IsRunning Then
                        Return New PerformResult(PerformResult.ResultEnum.FailedStationOffAirOrAudioEngineOffline, MyriadPlayoutCore6.My.Resources.CommandResources.QaeNotRunningText)
                    End If
                    If .ActiveItems.ItemsCount <= 0 Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeCurrentlyEmptyText)
                    End If
                    ' Next is position 1: with ItemsCount = 1 the upper bound is 0, so the check
                    ' fails and QaeNoNextItemText is returned.
                    Dim qaeItemIndex As Integer = 1
                    If Not IsInRange(qaeItemIndex, 0, .ActiveItems.ItemsCount - 1) Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeNoNextItemText)
                    End If
                    If .ActiveItems.QaeItems.Item(qaeItemIndex).LogItem Is Nothing OrElse .ActiveItems.QaeItems.Item(qaeItemIndex).LogItem.Reference = 0 Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeItemNotDumpableText)
                    End If
                    Dim result As Boolean = Await .DumpItemAsync(qaeItemIndex, QaeBase.DumpTypeEnum.Dump, True).ConfigureAwait(False)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                ElseIf commandLine.StartsWith("LOG DUMPLATER", StringComparison.InvariantCultureIgnoreCase) OrElse commandLine.StartsWith("DASHBOARD DUMPLATER", StringComparison.InvariantCultureIgnoreCase) Then
                    If .QaeState Is Nothing OrElse Not .QaeState.IsRunning Then
                        Return New PerformResult(PerformResult.ResultEnum.FailedStationOffAirOrAudioEngineOffline, MyriadPlayoutCore6.My.Resources.CommandResources.QaeNotRunningText)
                    End If
                    If .ActiveItems.ItemsCount <= 0 Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeCurrentlyEmptyText)
                    End If
                    ' Later is position 2, so at least three queued items are needed for the upper
                    ' bound ItemsCount - 1 to reach 2.
                    Dim qaeItemIndex As Integer = 2
                    If Not IsInRange(qaeItemIndex, 0, .ActiveItems.ItemsCount - 1) Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeNoLaterItemText)
                    End If
                    If .ActiveItems.QaeItems.Item(qaeItemIndex).LogItem Is Nothing OrElse .ActiveItems.QaeItems.Item(qaeItemIndex).LogItem.Reference = 0 Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeItemNotDumpableText)
                    End If
                    Dim result As Boolean = Await .DumpItemAsync(qaeItemIndex, QaeBase.DumpTypeEnum.Dump, True).ConfigureAwait(False)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                ElseIf commandLine.StartsWith("LOG PRECUE", StringComparison.InvariantCultureIgnoreCase) Then
                    If .QaeState Is Nothing OrElse Not .QaeState.IsRunning Then
                        Return New PerformResult(PerformResult.ResultEnum.FailedStationOffAirOrAudioEngineOffline, MyriadPlayoutCore6.My.Resources.CommandResources.QaeNotRunningText)
                    End If
                    ' Result is fixed at True, so Success is reported whenever the awaited call
                    ' finishes without throwing, whatever it did.
                    Dim result As Boolean = True
                    Await .CheckEnoughMediaItemsFullyCuedAsync(True).ConfigureAwait(False)
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                ElseIf commandLine.StartsWith("LOG TOGGLEENDING", StringComparison.InvariantCultureIgnoreCase) Then
                    If .QaeState Is Nothing OrElse Not .QaeState.IsRunning Then
                        Return New PerformResult(PerformResult.ResultEnum.FailedStationOffAirOrAudioEngineOffline, MyriadPlayoutCore6.My.Resources.CommandResources.QaeNotRunningText)
                    End If
                    If .ActiveItems.ItemsCount <= 0 Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeCurrentlyEmptyText)
                    End If
                    Dim qaeItemIndex As Integer = 0
                    If Not IsInRange(qaeItemIndex, 0, .ActiveItems.ItemsCount - 1) Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeNoCurrentItemText)
                    End If
                    ' Unlike the dump commands, this needs the current item to have a chain type,
                    ' not a nonzero log reference.
                    If .ActiveItems.QaeItems.Item(qaeItemIndex).LogItem Is Nothing OrElse Not .ActiveItems.QaeItems.Item(qaeItemIndex).HasChainType Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.QaeItemNotToggleableText)
                    End If
                    Dim result As Boolean = True
                    ' Executes the command object directly with the current queue item as its
                    ' parameter; its outcome is not observed, so Success follows unconditionally.
                    .ToggleItemChainTypeCommand.Execute(.ActiveItems.QaeItems.Item(qaeItemIndex))
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                ElseIf commandLine.StartsWith("LOG ITEM ", StringComparison.InvariantCultureIgnoreCase) Then
                    ' Matched only when a space follows ITEM, so bare "LOG ITEM" skips this branch
                    ' and ends as an unknown command; this branch itself always reports Failed.
                    Dim result As Boolean = False       'the QAE items window is not implemented for laptop/phone in 6.4
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                ElseIf commandLine.StartsWith("LOG VIEW ", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim result As Boolean = False       'the QAE window is not implemented for laptop/phone in 6.4
                    Return New PerformResult(If(result, PerformResult.ResultEnum.Success, PerformResult.ResultEnum.Failed))
                End If
            End With
        End If

        ' Example trace of "PLAYER PLAY 2": tempString is "PLAY 2", its first space is at 4, the
        ' parameters are " 2" with the space kept, splitting on commas gives [" 2"], and Val skips
        ' the leading blank to give player 2.
        If commandLine.StartsWith("PLAYER ", StringComparison.InvariantCultureIgnoreCase) Then
            Dim tempString As String = commandLine.Substring("PLAYER ".Length)
            Dim playerIndex As Integer = 0
            Dim playerParameters As String = ""
            Dim indexEnd As Integer
            Dim [paramArray]() As String

            indexEnd = tempString.IndexOf(" ", StringComparison.CurrentCultureIgnoreCase)
            ' A value of 0 means the text after PLAYER begins with a space, and -1 means it has no
            ' space; both mean no parameters follow the sub-command.
            If indexEnd <= 0 Then
                Return New PerformResult(PerformResult.ResultEnum.FailedInvalidSetting, MyriadPlayoutCore6.My.Resources.CommandResources.FailedLegacyCommandDidNotHaveAnyParametersText)
            End If
            playerParameters = tempString.Substring(indexEnd)
            If playerParameters <= "" Then
                Return New PerformResult(PerformResult.ResultEnum.FailedInvalidSetting, MyriadDatabaseCore6.My.Resources.FavouritesResources.CmdFailedLegacyCommandDidNotHavePlayerIndexText)
            End If
            ' Parameters are comma-separated. The first is the player number and, for PREVIEWMODE,
            ' the second is the mode name, e.g. "PLAYER PREVIEWMODE 3,ForceYes" gives [" 3",
            ' "ForceYes"].
            [paramArray] = playerParameters.Split(CType(",", Char))
            ' Val reads leading digits and returns 0 for non-numeric text such as "x", which the
            ' player range check starting at 1 rejects; CType rounds the Double that Val returns.
            playerIndex = CType(Val([paramArray](0)), Integer)
            With My.Application.MediaEngine
                If Not IsInRange(playerIndex, 1, .MediaPlayers.NumberPlayers) Then
                    Return New PerformResult(PerformResult.ResultEnum.FailedInvalidSetting, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.PlayerInvalidPlayerIndexColonText, playerIndex.ToString))
                End If
                With .MediaPlayers.Players.Item(playerIndex)

                    ' Close and preview-mode handling come before the MediaId test, so they also
                    ' work on an empty player; every later sub-command needs loaded media.
                    If tempString.StartsWith("CLOSE ", StringComparison.InvariantCultureIgnoreCase) Or tempString.StartsWith("EJECT ", StringComparison.InvariantCultureIgnoreCase) Then
                        If Await .CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.LegacyCommand).ConfigureAwait(False) Then
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        Else
                            Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.PlayerFailedToCloseText)
                        End If
                    ElseIf tempString.StartsWith("PREVIEWMODE ", StringComparison.InvariantCultureIgnoreCase) Then
                        If [paramArray].Count < 2 Then
                            Return New PerformResult(PerformResult.ResultEnum.FailedIllegalParameter, MyriadPlayoutCore6.My.Resources.CommandResources.ParametersRequiredPlayerindexPreviewmodeRequestForceClearText)
                        End If
                        Dim previewMode As PlayerPreviewMode = PlayerPreviewMode.Unknown
                        ' Case-insensitive parse of the second parameter. A parsed value with no
                        ' Case below leaves the Select and continues into the media checks, where
                        ' it matches no sub-command.
                        [Enum].TryParse([paramArray](1), True, previewMode)
                        Select Case previewMode
                            Case PlayerPreviewMode.Unknown
                                Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.CouldNotParsePreviewModeText)
                            Case PlayerPreviewMode.RequestClear
                                .RequestPreviewMode = False
                                .PreviewMode = False
                                Return New PerformResult(PerformResult.ResultEnum.Success)
                            Case PlayerPreviewMode.RequestYes
                                .RequestPreviewMode = True
                                ' RequestYes only records the request, switching preview on at
                                ' once only when the player has finished and isn't already in
                                ' preview; ForceYes below sets both flags unconditionally.
                                If .State.Status = MediaPlayerState.StatusEnum.Finished And .PreviewMode = False Then .PreviewMode = True
                                Return New PerformResult(PerformResult.ResultEnum.Success)
                            Case PlayerPreviewMode.ForceYes
                                .RequestPreviewMode = True
                                .PreviewMode = True
                                Return New PerformResult(PerformResult.ResultEnum.Success)
                        End Select
                    End If
                    ' With MediaId 0 this returns PlayerEmptyText even for an unrecognised
                    ' sub-command, which would otherwise reach the unknown-command result.
                    If .MediaId = 0 Then
                        Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.PlayerEmptyText)
                    ElseIf tempString.StartsWith("PLAY ", StringComparison.InvariantCultureIgnoreCase) Then
                        If Await .PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.LegacyCommand).ConfigureAwait(False) Then
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        Else
                            Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.PlayerFailedToPlayText)
                        End If
                    ElseIf tempString.StartsWith("CUE ", StringComparison.InvariantCultureIgnoreCase) Or tempString.StartsWith("RECUE ", StringComparison.InvariantCultureIgnoreCase) Then
                        If Await .ReCueAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.LegacyCommand).ConfigureAwait(False) Then
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        Else
                            Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.PlayerFailedToRecueText)
                        End If
                    ElseIf tempString.StartsWith("PAUSE ", StringComparison.InvariantCultureIgnoreCase) Then
                        If Await .PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.LegacyCommand).ConfigureAwait(False) Then
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        Else
                            Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.PlayerFailedToPauseText)
                        End If
                    ElseIf tempString.StartsWith("TOGGLEPLAYPAUSE ", StringComparison.InvariantCultureIgnoreCase) Then
                        If Await .PlayPauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.LegacyCommand).ConfigureAwait(False) Then
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        Else
                            Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.PlayerFailedToPlayPauseText)
                        End If
                    Else
                        'done nothing; wrong command
                    End If
                End With
            End With
        End If

        ' Also reached by PLAYER commands that matched no sub-command; since they don't start with
        ' IC, they end at the final Else as unknown commands.
        If commandLine.StartsWith("IC ", StringComparison.InvariantCultureIgnoreCase) _
            OrElse commandLine.StartsWith("INSTANTCART ", StringComparison.InvariantCultureIgnoreCase) Then

            ' The first space separates IC or INSTANTCART from the rest, e.g. "IC LOAD 12" gives
            ' tempString "LOAD 12", commandString "LOAD" and cartParameters "12".
            Dim parameterIndex As Integer = commandLine.IndexOf(" ", StringComparison.InvariantCultureIgnoreCase)
            Dim tempString As String = commandLine.Substring(parameterIndex + 1)
            Dim cartNumber As Integer = 0
            Dim cartParameters As String = ""
            Dim indexEnd As Integer
            Dim [paramArray]() As String

            indexEnd = tempString.IndexOf(" ", StringComparison.CurrentCultureIgnoreCase)
            If indexEnd <= 0 Then
                Return New PerformResult(PerformResult.ResultEnum.FailedInvalidSetting, MyriadPlayoutCore6.My.Resources.CommandResources.FailedLegacyCommandDidNotHaveAnyParametersText)
            End If
            Dim commandString As String = tempString.Substring(0, indexEnd)
            Dim icCommand As LegacyICCommandEnum = LegacyICCommandEnum.Unknown
            [Enum].TryParse(commandString, True, icCommand)

            'process params
            cartParameters = tempString.Substring(indexEnd + 1)
            ' Catches a trailing space with nothing after it, e.g. "IC PLAY " leaves
            ' cartParameters empty.
            If cartParameters <= "" Then
                Return New PerformResult(PerformResult.ResultEnum.FailedInvalidSetting, MyriadPlayoutCore6.My.Resources.CommandResources.FailedLegacyCommandDidNotHaveFavouriteIndexText)
            End If
            [paramArray] = cartParameters.Split(CType(",", Char))
            cartNumber = CType(Val([paramArray](0)), Integer)
            With My.Application.Favourites
                ' This fixed 1 to 400 check runs before the command name is looked at, so an
                ' unsupported IC command with a bad number reports an invalid favourite index
                ' rather than an unknown command.
                If Not IsInRange(cartNumber, 1, 400) Then
                    Return New PerformResult(PerformResult.ResultEnum.FailedInvalidSetting, String.Format(MyriadDatabaseCore6.My.Resources.FavouritesResources.InvalidFavouriteindexColonText, cartNumber))
                End If
                Select Case icCommand
                    Case LegacyICCommandEnum.Play, LegacyICCommandEnum.Load
                        cartNumber = CType(Val([paramArray](0)), Integer)
                        ' The number must also lie within the current set's favourites list, e.g.
                        ' with 24 favourites "IC PLAY 30" passes the 400 check and fails here.
                        If Not IsInRange(cartNumber, 1, .CurrentSet.FavouritesList.Count) Then
                            Return New PerformResult(PerformResult.ResultEnum.FailedInvalidSetting, String.Format(MyriadDatabaseCore6.My.Resources.FavouritesResources.InvalidFavouriteindexColonText, cartNumber))
                        End If
                        If icCommand = LegacyICCommandEnum.Play Then
                            ' Fires without awaiting anything and reports Success at once; Load
                            ' instead waits for a player to be cued and fails when none is
                            ' returned.
                            .FireFavouriteByIndex(cartNumber)
                            Return New PerformResult(PerformResult.ResultEnum.Success)
                        Else
                            ' The player that received the favourite comes back, or Nothing when
                            ' cueing failed.
                            Dim result As MediaPlayerBase = Await .CueFavouriteByIndexAsync(cartNumber, True).ConfigureAwait(False)
                            If result IsNot Nothing Then
                                Return New PerformResult(PerformResult.ResultEnum.Success)
                            Else
                                Return New PerformResult(PerformResult.ResultEnum.Failed, MyriadPlayoutCore6.My.Resources.CommandResources.PlayerFailedToPlayText)
                            End If
                        End If
                    Case Else
                        'case LOADPREVIEW, LOADMUTE, LOADINHIBIT etc not yet implemented in laptop/phone
                        Return New PerformResult(PerformResult.ResultEnum.FailedUnknownCommand, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidIcCommandColonText, commandLine))
                End Select
            End With
        Else
            ' Any text that got this far without returning is reported with the whole command line
            ' in the message.
            Return New PerformResult(PerformResult.ResultEnum.FailedUnknownCommand, String.Format(MyriadPlayoutCore6.My.Resources.CommandResources.InvalidCommandColonText, commandLine))
        End If
    End Function
End Class
End Namespace
