' Handles the players family of remote commands for one station's media engine. It turns a verb
' and a positional parameter array into player actions and returns a PerformResult.
' HandlePlayersCommandAsync first resolves the engine from the station parameter and answers the
' three read-only queries at once. For every other verb it runs two Select passes over the same
' command value. The first pass checks parameters and resolves the target player, plus the media
' item for item verbs; CloseAll, SetVolume, SetPreviewMode, SetDucked, MuteAll and UnMuteAll
' finish inside it, and the second pass then acts on the resolved player, with the player, mediaId
' and mediaItem locals carrying state between the passes.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.WPF
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports System.Threading
Imports Newtonsoft.Json
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState

Namespace Commands

  Partial Public Class Processor
    Inherits MyriadPlayoutCore6.Commands.ProcessorBase

    ''' <summary>
    ''' Parameters are positional. Slot 0 is always the station identifier, and slot 1 is usually a
    ''' 1-based player index. Later slots hold a mediaId, a fade duration in milliseconds or a
    ''' volume percentage, depending on the verb. Validation failures are reported through the
    ''' PerformResult code with a resource text rather than thrown, so callers must inspect the
    ''' result instead of catching exceptions.
    ''' </summary>
    Public Overrides Async Function HandlePlayersCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
      '---------------------------------------------------------------------------------------------------------------------------------------
      Debug("Entered HandlePlayersCommandAsync")

      ' check for valid Command
      If String.IsNullOrWhiteSpace(objectVerb) = True Then
        Debug("...failed, no Verb")
        ' An empty or whitespace verb is rejected before the station or parameters are looked at,
        ' so even the read-only queries need a verb.
        Return New PerformResult(PerformResult.ResultEnum.NoVerb, My.Resources.CommandResources.NoVerbText)
      End If
      Dim command As PlayersCommandTypeEnum
      ' Matching ignores case, so "play" and "PLAY" select the same member. When parsing fails,
      ' the returned Boolean is discarded and command keeps the enum's default value; both Select
      ' passes below then dispatch on that value like any other.
      [Enum].TryParse(objectVerb, True, command)

      If parametersArray Is Nothing Then
        ' Turning Nothing into an empty array lets every later Count check run without a null
        ' test. With no parameters, the station lookup receives an empty string.
        parametersArray = {}
      End If

      ' get the internal Id of the Station from the guid in the parametersArray
      Dim stationId As Integer = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)), False)

      ' check that the stationId is open
      Dim mediaEngine As MediaEngine
      ' A negative id from GetStationId selects the application's default media engine, so the
      ' station slot may be blank. A non-negative id must name a station currently in
      ' ActiveStations that owns its own engine.
      If stationId < 0 Then
        ' assume the default Station
        mediaEngine = My.Application.MediaEngine
      Else
        Dim stationinfo As ActiveStationInfo = Nothing
        If My.Application.ActiveStations.TryGetValue(stationId, stationinfo) = False Then
          Debug("...failed, station not open")
          ' A station that is known but not open is reported as NotAvailable; it does not fall
          ' back to the default engine.
          Return New PerformResult(PerformResult.ResultEnum.NotAvailable, My.Resources.DatabaseResources.StationNotOpenText)
        End If
        If stationinfo?.MediaEngine Is Nothing Then
          Debug("...failed, station does not have a Media Engine")
          ' The station can be open yet have no MediaEngine; that case is also NotAvailable,
          ' checked separately so the reply text tells the two cases apart.
          Return New PerformResult(PerformResult.ResultEnum.NotAvailable, My.Resources.CommandResources.StationDoesNotHaveMediaEngineText)
        End If
        ' From here on mediaEngine is never Nothing, and every player lookup below goes through
        ' it.
        mediaEngine = stationinfo.MediaEngine
      End If


      ' The three queries need nothing beyond the station, so they reply before the
      ' parameter-count checks used by the remaining verbs.
      Select Case command

        Case PlayersCommandTypeEnum.NumberPlayers
          '---------------------------------------------------------------------------------------------------------------------------------
          Debug("...success")
          ' The count is returned as the result's value with an empty message, so callers read the
          ' number rather than text.
          Return New PerformResult(PerformResult.ResultEnum.NoErrorText, "", mediaEngine.MediaPlayers.NumberPlayers)

        Case PlayersCommandTypeEnum.NumberPlayersAvailable
          '-----------------------------------------------------------------------------------------------------------------------------------------
          Debug("...success")
          ' Counts the players that GetAvailablePlayerCount reports for StatusEnum.Empty, meaning
          ' free players rather than the total given by NumberPlayers.
          Return New PerformResult(PerformResult.ResultEnum.NoErrorText, "", mediaEngine.MediaPlayers.GetAvailablePlayerCount(StatusEnum.Empty))

        Case PlayersCommandTypeEnum.Status
          '-------------------------------------------------------------------------------------------------------------------------------
          Debug("...success")
          Dim lostatus = From p In mediaEngine.MediaPlayers.Players.Values Select New PlayerStatusResult(p)
          ' Each player is wrapped in a PlayerStatusResult, and Json.NET serialises the query to a
          ' JSON array. The LINQ query only runs while it is being serialised, so the array shows
          ' player state at that moment; an engine with no players yields an empty array.
          Dim json = JsonConvert.SerializeObject(lostatus)
          Return New PerformResult(PerformResult.ResultEnum.NoErrorText, "", json)

        ' Every verb from here on needs at least one parameter, the station slot; the sub-cases
        ' then demand more depending on their layout.
        Case Else 'the remainder all require a player Index followed by a mediaId or other parameters
          '----------------------------------------------------------------------------------------------------------------------------------------------------
          If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            Debug("...failed, no parameters")
            ' Without even the station slot there is no player index or mediaId to read, so the
            ' command stops with ParameterError.
            Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.GeneralResources.NoParametersText)
          End If


          ' process the command
          Dim player As MediaPlayerBase = Nothing
          ' mediaId and mediaItem stay 0 and Nothing for the player-indexed verbs. Only the item
          ' verbs fill them, and the second pass reads them for quick-play calls and for the
          ' mediaId shown in failure texts.
          Dim mediaId As Integer = 0
          Dim mediaItem As MediaItem = Nothing

          ' First pass: validate parameters and pick the player. Verbs that need no player action
          ' return from inside this pass.
          Select Case command

            ' Player-indexed verbs act on whatever is already loaded in the named player. The
            ' layout is station and player index; FadeToClosed adds a fade duration in
            ' milliseconds, and FadeTo adds a fade duration and a target volume percent.
            Case PlayersCommandTypeEnum.Play,
                 PlayersCommandTypeEnum.PlayRun,
                 PlayersCommandTypeEnum.PlayCommandRun,
                 PlayersCommandTypeEnum.CancelLoop,
                 PlayersCommandTypeEnum.ReCue,
                 PlayersCommandTypeEnum.Pause,
                 PlayersCommandTypeEnum.Close,
                 PlayersCommandTypeEnum.FadeToClosed,
                 PlayersCommandTypeEnum.FadeTo

              ' require 2+ parameters: eg: playerindex mediaId
              If parametersArray.Count <= 1 Then
                Debug("...failed, missing parameters")
                ' A Count of 1 or less means slot 1, the player index, is missing.
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.PlayerParametersRequiredStationidPlayerindexText)
              End If
              ' FadeToClosed later reads its duration from slot 2 and so needs three entries.
              ' FadeTo also reads a volume from slot 3 and needs four, e.g. station, "2", "3000",
              ' "40".
              If command = PlayersCommandTypeEnum.FadeToClosed AndAlso parametersArray.Count <= 2 Then
                Debug("...failed, missing parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.PlayerParamsRequiredStationIdPlayerIndexFadeDurMsecVolPercText)
              End If
              If command = PlayersCommandTypeEnum.FadeTo AndAlso parametersArray.Count <= 3 Then
                Debug("...failed, missing parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.PlayerParamsRequiredStationIdPlayerIndexFadeDurMsecVolPercText)
              End If

              ' get the 'Player' to use
              Dim playerIndex = Val(parametersArray(1))
              ' Val reads the leading number of the text and gives 0 for text that is not numeric.
              ' For example "2" gives 2, "2x" gives 2 and "x" gives 0, so a garbled index falls
              ' below the lower bound of 1 used here.
              If IsInRange(playerIndex, 1, mediaEngine.MediaPlayers.NumberPlayers) = False Then
                Debug("...failed, invalid playerIndex:" & playerIndex.ToString)
                Return New PerformResult(PerformResult.ResultEnum.NotAvailable, String.Format(My.Resources.CommandResources.PlayerInvalidPlayerIndexColonText, playerIndex))
              End If
              ' The player is looked up in Players with the checked index as the key. This is the
              ' same collection that QuickPlayRun later searches by the quick-play result.
              player = mediaEngine.MediaPlayers.Players(playerIndex)

              ' get to the next parameter
              If player.MediaId = 0 Then
                ' player is empty
                If command = PlayersCommandTypeEnum.Close Then
                  ' ensure its closed - already is 
                  Debug("...success, already closed")
                  ' A player whose MediaId is 0 holds nothing. Close on such a player is treated
                  ' as already done and reports success with a no-work text.
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText, My.Resources.CommandResources.PlayerNoWorkToDoNotInPlayerText)
                End If
                Debug("...failed, player empty:" & playerIndex.ToString)
                ' Every other verb in this group fails on an empty player, because there is
                ' nothing loaded to play, pause, fade or re-cue.
                Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerEmptyText)
              End If
              ' ok, mediaId is in the Player

            Case PlayersCommandTypeEnum.QuickPlayItem,
                     PlayersCommandTypeEnum.QuickPlayRun,
                     PlayersCommandTypeEnum.QuickPlayCommandRun,
                     PlayersCommandTypeEnum.CancelLoopitem,
                     PlayersCommandTypeEnum.QuickCueItem,
                     PlayersCommandTypeEnum.PauseItem,
                     PlayersCommandTypeEnum.CloseItem,
                     PlayersCommandTypeEnum.FadeToClosedItem,
                     PlayersCommandTypeEnum.FadeToItem

              ' require 2/3/4 parameters: eg: playerindex mediaId
              ' or can be : stationId playerIndex mediaId {FadeToVolumePercent} or {FadeToVolumePercent FadeDuration}
              If parametersArray.Count <= 2 Then
                ' Item verbs need station, player index and mediaId. Slot 1 may be 0 so that the
                ' mediaId chooses the player instead.
                Debug("...failed, missing parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.ParametersRequiredStationIdPlayerIndexMediaIdText)
              End If
              ' FadeToClosedItem reads its duration from slot 3, and FadeToItem also reads a
              ' volume from slot 4, hence the higher minimum counts: four and five entries.
              If command = PlayersCommandTypeEnum.FadeToClosedItem AndAlso parametersArray.Count <= 3 Then
                Debug("...failed, missing parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.ParamsRequiredStationIdPlayerIndexMediaIdFadeDurMsecText)
              End If
              If command = PlayersCommandTypeEnum.FadeToItem AndAlso parametersArray.Count <= 4 Then
                Debug("...failed, missing parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.ParamsRequiredStationIdPlayerIndexMediaIdFadeDurMsecVolPercText)
              End If

              ' get the Player specified if present
              If Val(parametersArray(1)) > 0 Then
                ' Only a positive index is considered. An index that is zero, negative or out of
                ' range is ignored rather than rejected, and player stays Nothing so the mediaId
                ' decides the player below.
                Dim playerIndex = Val(parametersArray(1))
                If IsInRange(playerIndex, 1, mediaEngine.MediaPlayers.NumberPlayers) = True Then
                  player = mediaEngine.MediaPlayers.Players(playerIndex)
                End If
              End If

              ' get the mediaId
              mediaId = Val(parametersArray(2))
              ' 0 is the MediaId an empty player carries, so it is refused as a target. Val also
              ' yields 0 for text that is not a number, e.g. "abc".
              If mediaId = 0 Then
                Debug("...failed, no mediaId specified")
                Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.MediaResources.NoMediaIdSpecifiedText)
              End If

              ' Without an explicit player, the search first asks for a player already holding
              ' this mediaId in any status. If none is found, it tries
              ' GetActualPlayerFromListPlayersByMediaId. If both fail, player stays Nothing and is
              ' chosen later from the free players.
              If player Is Nothing Then
                ' see if mediaId currently in a Player
                player = mediaEngine.MediaPlayers.GetPlayerByMediaId(mediaId, 0, StatusEnum.Any)
              End If
              If player Is Nothing Then
                player = mediaEngine.MediaPlayers.GetActualPlayerFromListPlayersByMediaId(mediaId, 0)
              End If

              ' CloseItem never reads the database. It only needs to know whether some player
              ' holds the item.
              If command = PlayersCommandTypeEnum.CloseItem Then
                '-----------------------------------------------------------------------------------
                ' commandType CloseItem - if in a Player then go on to close it, otherwise forget it
                If player Is Nothing Then
                  Debug("...success, already closed")
                  ' An item that no player holds counts as already closed and reports success with
                  ' the no-work text.
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText, My.Resources.CommandResources.PlayerNoWorkToDoNotInPlayerText)
                End If
              Else

                ' read this item from the database
                mediaItem = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
                ' ReadItem returning Nothing means the id was not found. The failure text includes
                ' the mediaId so the caller can tell which request failed.
                If mediaItem Is Nothing Then
                  Debug("...failed, mediaItem Not found:" & mediaId.ToString)
                  Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.MediaitemNotFoundColon0Text, mediaId))
                End If
                ' contentType starts as the stored item's type and may be replaced below. It alone
                ' decides command handling and which free player to take, while mediaItem keeps
                ' the item as read.
                Dim contentType As MediaContentTypesEnum = mediaItem.ContentType
                ' Audio, video and both presentation orientations may be lists standing for a
                ' playlist. ResolveActualMediaToPlay picks the entry due now, based on the station
                ' and the current UTC time.
                Select Case contentType
                  '----------------------------------------------------------------------------------------------------------
                  Case MediaContentTypesEnum.Audio, MediaContentTypesEnum.Video,
                         MediaContentTypesEnum.PresentationLandscape, MediaContentTypesEnum.PresentationPortrait
                    ' for An Media Content type such as video, audio or an audio wall, 
                    ' then the list will represent a Playlist, so resolve it for the item we'll want to play
                    Dim ramtpresult = MediaEngCoreShared.ResolveActualMediaToPlay(mediaItem,
                                                                                stationId,
                                                                                Nothing,
                                                                                DateTime.UtcNow,
                                                                                0)
                    ' With no resolvable entry the verb cannot run and fails. When an entry is
                    ' found, only its ContentType is copied; mediaItem itself is not replaced by
                    ' ItemToPlay.
                    If ramtpresult.ItemToPlay Is Nothing Then
                      Debug("...failed, mediaItem was read as list, but could not resolve item to play:" & mediaId.ToString)
                      Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.FailedMediaitemWasReadAsListCouldNotResolveItemToPlayColon0Text, mediaId))
                    End If
                    ' save the potentially different media type
                    contentType = ramtpresult.ItemToPlay.ContentType
                  ' Other content types keep the type read from the database unchanged.
                  Case Else
                    ' ignore other media contents types
                End Select

                ' Items of type Command are executed rather than loaded into a player. They leave
                ' the method here and never reach player allocation or the second pass.
                If contentType = MediaContentTypesEnum.Command Then
                  '-------------------------------------------------------------------------------------------------------------------------
                  If command = PlayersCommandTypeEnum.QuickPlayCommandRun Then
                    ' QuickPlayCommandRun awaits the whole command run and passes its
                    ' PerformResult back unchanged as this method's reply.
                    Dim response = Await PerformMediaItemCommandAsync(mediaItem, CommandSourceEnum.Station, mediaId).ConfigureAwait(False)
                    Debug("result: " & response.ToString)
                    Return response
                  ElseIf command = PlayersCommandTypeEnum.QuickPlayItem Then
                    '------------------------------------------------------------------------------------------
                    Dim didItStart = PerformMediaItemCommand(mediaItem, CommandSourceEnum.Station, mediaId)
                    ' QuickPlayItem starts the command without waiting for it. A non-Nothing
                    ' return from PerformMediaItemCommand is taken as a successful start, so the
                    ' reply is sent before the command finishes.
                    If didItStart Is Nothing Then
                      Debug("result: failed to start Executioner")
                      Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerCommandTypeMediaItemCouldNotBeStartedText)
                    Else
                      Debug("result: Executioner started OK")
                      Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
                    End If
                  Else
                    Debug("...failed, command not supported for MediaItems that are Commands:" & command.ToString)
                    ' Any other item verb, e.g. PauseItem or FadeToItem, cannot apply to a command
                    ' item and is answered with NotAvailable, naming the verb.
                    Return New PerformResult(PerformResult.ResultEnum.NotAvailable, String.Format(My.Resources.CommandResources.PlayerInvalidCommandForCommandTypeMediaItemsColonText, command))
                  End If
                End If

                ' check if we already have a player
                If player Is Nothing Then
                  ' get the next available player for this Content Type
                  ' and use it - could be nothing is available
                  player = mediaEngine.MediaPlayers.GetAvailablePlayer(contentType)
                  ' When no player was named or found by mediaId, GetAvailablePlayer chooses one
                  ' suited to contentType. If no player is free, the command fails instead of
                  ' waiting.
                  If player Is Nothing Then
                    Debug("...failed, no available Players")
                    Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerNoAvailablePlayersText)
                  End If
                End If

              End If

            ' CloseAll takes no player index and replies from within this pass.
            Case PlayersCommandTypeEnum.CloseAll
              '-----------------------------------
              With mediaEngine.MediaPlayers
                ' The loop reuses the outer player local. Only players whose state has content are
                ' closed, and each close is awaited before the next starts, so the reply comes
                ' after all closes finish.
                For Each player In .Players.Values
                  If player.State.HasContent Then
                    Await player.CloseAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)
                  End If
                Next
              End With
              Debug("...success")
              ' Success is reported without checking each CloseAsync result.
              Return New PerformResult(PerformResult.ResultEnum.NoErrorText)

            ' SetVolume layout is station, player index, volume percent. Unlike the item verbs, a
            ' zero or invalid index is an error here, not a cue to search.
            Case PlayersCommandTypeEnum.SetVolume
              '------------------------------------
              If parametersArray.Count <= 2 Then
                Debug("...failed, missing parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.ParametersRequiredStationidPlayerindexVolumepercentageText)
              End If

              ' get the Player specified
              If Val(parametersArray(1)) > 0 Then
                Dim playerIndex = Val(parametersArray(1))
                If IsInRange(playerIndex, 1, mediaEngine.MediaPlayers.NumberPlayers) = False Then
                  Debug("...failed, no player specified")
                  Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.NoPlayerSpecifiedText)
                End If
                player = mediaEngine.MediaPlayers.Players(playerIndex)
              Else
                Debug("...failed, no player specified")
                ' Zero or non-numeric text in slot 1 gives Val 0, which lands here with the same
                ' text as an out-of-range index.
                Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.NoPlayerSpecifiedText)
              End If

              Dim volumePercent As Single = 100
              ' Single.TryParse uses the current culture, so the decimal separator follows the
              ' host's settings. For example "50" parses to 50, while "150" parses but then falls
              ' outside the 0 to 100 range.
              If Single.TryParse(parametersArray(2), volumePercent) = False Then
                Debug("...failed, couldn't understand volumePercentage")
                Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerCouldNotUnderstandVolumePercentageText)
              End If
              If IsInRange(volumePercent, 0, 100) = False Then
                Debug("...failed, volumePercentage must be 0 to 100")
                Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerVolumepercentageMustBe0To100Text)
              End If
              ' The volume is applied immediately, without a fade, and whether the player is
              ' playing or not.
              player.CurrentVolume = volumePercent
              Debug("...success")
              Return New PerformResult(PerformResult.ResultEnum.NoErrorText)

            ' SetPreviewMode layout is station, player index and a mode name: Request, Force or
            ' Clear.
            Case PlayersCommandTypeEnum.SetPreviewMode
              '-----------------------------------------
              If parametersArray.Count <= 2 Then
                Debug("...failed, missing parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.ParametersRequiredStationidPlayerindexPreviewmodeRequestForceClearText)
              End If

              ' get the Player specified
              If Val(parametersArray(1)) <> 0 Then
                Dim playerIndex = Val(parametersArray(1))
                ' A negative index is rejected with the same text as a missing one. A positive
                ' index beyond NumberPlayers gets the invalid-index text with the number in it.
                If playerIndex <= 0 Then
                  Debug("...failed, no player specified")
                  Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.NoPlayerSpecifiedText)
                End If
                If IsInRange(playerIndex, 1, mediaEngine.MediaPlayers.NumberPlayers) = False Then
                  Debug("...failed, invalid playerIndex:" & playerIndex.ToString)
                  Return New PerformResult(PerformResult.ResultEnum.NotAvailable, String.Format(My.Resources.CommandResources.PlayerInvalidPlayerIndexColonText, playerIndex))
                End If
                player = mediaEngine.MediaPlayers.Players(playerIndex)
              Else
                Debug("...failed, no player specified")
                Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.NoPlayerSpecifiedText)
              End If

              Dim previewMode As PlayerPreviewMode = PlayerPreviewMode.None
              ' The mode name is matched without regard to case. Text that does not parse leaves
              ' previewMode at None, which is rejected along with an explicit "None".
              [Enum].TryParse(parametersArray(2), True, previewMode)
              Select Case previewMode
                Case PlayerPreviewMode.None
                  Debug("...failed, couldn't understand previewMode")
                  Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.CouldNotParsePreviewModeText)

                Case PlayerPreviewMode.Clear
                  ' Clear switches off both the pending request and the active preview.
                  player.RequestPreviewMode = False
                  player.PreviewMode = False
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText)

                Case PlayerPreviewMode.Request
                  player.RequestPreviewMode = True
                  ' Request records the request, and it turns preview on at once only when the
                  ' player is empty and not already previewing. A loaded player only gets the
                  ' request flag set.
                  If player.State.Status = StatusEnum.Empty And Not player.PreviewMode Then
                    player.PreviewMode = True
                  End If
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText)

                Case PlayerPreviewMode.Force
                  ' Force sets both flags whatever the player's status or content.
                  player.RequestPreviewMode = True
                  player.PreviewMode = True
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End Select

            ' SetDucked acts on the whole engine. Slot 1 here is the ducked flag, not a player
            ' index, and slot 2 is the target percent.
            Case PlayersCommandTypeEnum.SetDucked
              '------------------------------------
              If parametersArray.Count <= 2 Then
                Debug("...failed, missing parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.ParametersRequiredStationidIsduckedDuckedtopercentageText)
              End If
              Dim isDucked As Boolean = False
              ' The flag accepts numbers or words. "1" or "-1" sets ducked because Val is
              ' non-zero; "true" gives 0 from Val and is then read by Boolean.TryParse. "0",
              ' "false" and unreadable text leave it False.
              If Val(parametersArray(1)) <> 0 Then
                isDucked = True
              Else
                Boolean.TryParse(parametersArray(1), isDucked)
              End If
              Dim duckedToPercent = Val(parametersArray(2))
              ' A percent of zero or less, including non-numeric text, falls back to the ducked
              ' volume from the database's player volume settings.
              If duckedToPercent <= 0 Then
                duckedToPercent = CType(My.Application.MyriadDatabase, MyriadDatabaseBase).DatabaseSettings.PlayerVolumes.GetDuckedVolumeAsPercent()
              End If
              ' SetDucked, MuteAll and UnMuteAll act on all players and reply from within this
              ' Select.
              mediaEngine.SetPlayersDucked(isDucked, duckedToPercent)
              Debug("...success")
              ' The reply reports success without a result from SetPlayersDucked.
              Return New PerformResult(PerformResult.ResultEnum.NoErrorText)

            ' MuteAll and UnMuteAll take station and a fade duration in milliseconds, and they
            ' apply to every player in the engine.
            Case PlayersCommandTypeEnum.MuteAll
              '----------------------------------
              If parametersArray.Count < 2 Then
                Debug("...failed, missing parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.ParametersRequiredStationidFadedurationmsecText)
              End If
              ' Max holds a negative duration at 0. For example "-500" becomes an instant change
              ' and "1500" becomes a 1.5 second fade.
              Dim fadeDurationMsec = Max(Val(parametersArray(1)), 0)
              For Each player In mediaEngine.MediaPlayers.Players.Values
                ' MuteOutputAsync is called without Await, so each player's fade is started and
                ' the reply is sent without waiting for any fade to finish.
                player.MuteOutputAsync(TimeSpan.FromMilliseconds(fadeDurationMsec))
              Next
              Debug("...success")
              Return New PerformResult(PerformResult.ResultEnum.NoErrorText)

            Case PlayersCommandTypeEnum.UnMuteAll
              '------------------------------------
              If parametersArray.Count < 2 Then
                Debug("...failed, missing parameters")
                Return New PerformResult(PerformResult.ResultEnum.ParameterError, My.Resources.CommandResources.ParametersRequiredStationidFadedurationmsecText)
              End If
              ' Same duration handling as MuteAll: slot 1 is read by Val and negative values are
              ' raised to 0.
              Dim fadeDurationMsec = Max(Val(parametersArray(1)), 0)
              For Each player In mediaEngine.MediaPlayers.Players.Values
                ' UnMuteOutputAsync is also started without Await for each player, so success
                ' means the fades were started, not finished.
                player.UnMuteOutputAsync(TimeSpan.FromMilliseconds(fadeDurationMsec))
              Next
              Debug("...success")
              Return New PerformResult(PerformResult.ResultEnum.NoErrorText)

            Case Else
              '--------
              Debug("...failed, unknown Command verb:" & objectVerb)
              ' Any verb with no case in this pass gets InvalidVerb. The reply echoes the raw verb
              ' text, not the parsed enum.
              Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(My.Resources.CommandResources.UnknownCommandVerbColon0Text, objectVerb))

          End Select

          ' Every player-indexed and item case above either sets player or returns. This guard
          ' protects the second pass, where each verb case uses player.
          If player Is Nothing Then
            Debug("...failed, invalid player")
            Return New PerformResult(PerformResult.ResultEnum.NotAvailable, My.Resources.CommandResources.InvalidPlayerText)
          End If

          ' player and mediaItem are resolved (or complete)
          Select Case command
            '------------------------------------------------------------------------------------------------------------

            Case PlayersCommandTypeEnum.Play
              '--------------------------------------
              If (Await player.PlayAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)) = True Then
                Debug("...success")
                ' Success depends only on PlayAsync's Boolean result; the action is tagged as
                ' coming from the user.
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerFailedToPlayText)


            ' PlayRun and PlayCommandRun record the player's mediaId before playing. They then
            ' hold the reply in WaitForPlayerAsync with that id and a new CancellationTokenSource,
            ' so the caller hears back only after that wait ends.
            Case PlayersCommandTypeEnum.PlayRun, PlayersCommandTypeEnum.PlayCommandRun
              '-----------------------------------------------------------------------------
              mediaId = player.MediaId
              If (Await player.PlayAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)) = False Then
                Debug("...failed")
                ' The failure text names the verb, because two verbs share this case.
                Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.FailedToPlayDuringText, command))
              End If
              Dim cts As New CancellationTokenSource
              Await WaitForPlayerAsync(command, player, mediaId, cts)
              Debug("...success")
              Return New PerformResult(PerformResult.ResultEnum.NoErrorText)

            ' Pause works on the player that already holds the item; there is no mediaId in this
            ' layout.
            Case PlayersCommandTypeEnum.Pause
              '-----------------------------
              If (Await player.PauseAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)) = True Then
                Debug("...success")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerFailedToPauseText)

            Case PlayersCommandTypeEnum.FadeToClosed
              '-------------------------------
              If player.State.IsPlaying = True Then
                ' Slot 2 holds the duration, e.g. "3000" fades over three seconds starting at the
                ' current played position. FadeAsync receives -1 and the FadeOut reason.
                Dim fadeDuration = TimeSpan.FromMilliseconds(Val(parametersArray(2)))
                If (Await player.FadeAsync(player.State.PlayedTimeActual,
                                          fadeDuration,
                                          -1,
                                          VolumeChangeReasonEnum.FadeOut).ConfigureAwait(False)) = True Then
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
                End If
              Else
                ' A player that is not playing is closed at once. The reply is success whatever
                ' CloseAsync returns.
                Await player.CloseAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)
                Debug("...success - Closed")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              ' Reached only when the player is playing and FadeAsync returned False.
              Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerFailedToFadeoutText)

            Case PlayersCommandTypeEnum.FadeTo
              '-------------------------------
              Dim fadeDuration = TimeSpan.FromMilliseconds(Val(parametersArray(2)))
              Dim newVolumePercent As Single
              If Single.TryParse(parametersArray(3), newVolumePercent) = False Then
                Debug("...failed, volumePercentage must be 0 to 100")
                Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerVolumepercentageMustBe0To100Text)
              End If

              ' A playing player fades from its current position with reason None. A player that
              ' is not playing has its volume set at once, with no fade.
              If player.State.IsPlaying = True Then
                ' start a fade to the value specified
                If (Await player.FadeToAsync(player.State.PlayedTimeActual, fadeDuration, newVolumePercent, VolumeChangeReasonEnum.None).ConfigureAwait(False)) = True Then
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
                End If
              Else
                ' not playing, change volume instantly
                player.CurrentVolume = newVolumePercent
                Debug("...success - set volume")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerFailedToFadeToText)

            Case PlayersCommandTypeEnum.ReCue
              '----------------------------
              If (Await player.ReCueAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)) = True Then
                Debug("...success")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerFailedToRecueText)

            Case PlayersCommandTypeEnum.CancelLoop
              '--------------------------------
              Dim [loop] = player.State.ActiveLoop
              If player.State.IsPlaying = True AndAlso [loop] IsNot Nothing Then
                If (Await player.CompleteActiveLoopAsync([loop].JumpToEnd).ConfigureAwait(False)) = True Then
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText, My.Resources.CommandResources.PlayerCompletedLoopText)
                End If
              Else
                If (Await player.PlayPauseAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)) = True Then
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
                End If
              End If
              Debug("...failed")
              ' Both branches share this failure text when their call returns False.
              Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerFailedToPlayPauseText)

            Case PlayersCommandTypeEnum.Close
              '----------------------------
              If (Await player.CloseAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)) = True Then
                Debug("...success")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerFailedToCloseText)

            ' QuickPlayItem passes the item as read, not the resolved list entry, together with
            ' the chosen player's Reference, to the application's QuickPlayMediaItemAsync. A
            ' non-zero return means it played.
            Case PlayersCommandTypeEnum.QuickPlayItem
              '--------------------------------------------------------------------------------------
              If (Await My.Application.QuickPlayMediaItemAsync(Me, New QuickPlayParams(mediaEngine,
                                                                     mediaItem,
                                                                     QuickPlayMediaModeEnum.Normal,
                                                                     MediaEngCoreShared.PlayMediaSourceEnum.StationPlayEvent,
                                                                     player.Reference,
                                                                     PlayerOrderSettings.ItemTypesEnum.Unknown), True).ConfigureAwait(False)) <> 0 Then
                Debug("...success")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.PlayerFailedToPlayitemColonText, mediaId))

            ' Same quick-play call as QuickPlayItem, but the non-zero result is then used as a key
            ' into Players to find the player that started. If that key is missing, the reply is
            ' success without waiting.
            Case PlayersCommandTypeEnum.QuickPlayRun, PlayersCommandTypeEnum.QuickPlayCommandRun
              '--------------------------------------------------------------------------------------
              mediaId = mediaItem.MediaId
              Dim result = Await My.Application.QuickPlayMediaItemAsync(Me, New QuickPlayParams(mediaEngine,
                                                                     mediaItem,
                                                                     QuickPlayMediaModeEnum.Normal,
                                                                     MediaEngCoreShared.PlayMediaSourceEnum.StationPlayEvent,
                                                                     player.Reference,
                                                                     PlayerOrderSettings.ItemTypesEnum.Unknown), True).ConfigureAwait(False)
              If result = 0 Then
                Debug("...failed")
                Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.FailedToPlayDuringText, command))
              End If
              ' wait for the player that started playing
              Dim playingPlayer As MediaPlayerBase = Nothing
              ' The wait watches the playing player's current MediaId, which may be a resolved
              ' playlist entry rather than the requested id.
              If mediaEngine.MediaPlayers.Players.TryGetValue(result, playingPlayer) = True Then
                Dim playingMediaId = playingPlayer.MediaId
                Dim cts As New CancellationTokenSource
                Await WaitForPlayerAsync(command, playingPlayer, playingMediaId, cts)
              End If
              Debug("...success")
              Return New PerformResult(PerformResult.ResultEnum.NoErrorText)

            Case PlayersCommandTypeEnum.PauseItem
              '---------------------------------------------------------------------------------
              If (Await player.PauseAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)) = True Then
                Debug("...success")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.PlayerFailedToPauseItemColonText, mediaId))

            Case PlayersCommandTypeEnum.QuickCueItem
              '---------------------------------------------------------------------------------
              If (Await My.Application.QuickCueMediaItemAsync(Me, New QuickPlayParams(mediaEngine,
                                                                     mediaItem,
                                                                     QuickPlayMediaModeEnum.Normal,
                                                                     MediaEngCoreShared.PlayMediaSourceEnum.StationPlayEvent,
                                                                     player.Reference,
                                                                     PlayerOrderSettings.ItemTypesEnum.Unknown), True).ConfigureAwait(False)) <> 0 Then
                Debug("...success")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.PlayerFailedToCueItemColonText, mediaId))

            ' Same loop-or-play-pause logic as CancelLoop, applied to the player found for the
            ' item.
            Case PlayersCommandTypeEnum.CancelLoopitem
              '------------------------------------
              Dim [loop] = player.State.ActiveLoop
              If player.State.IsPlaying = True AndAlso [loop] IsNot Nothing Then
                If (Await player.CompleteActiveLoopAsync([loop].JumpToEnd).ConfigureAwait(False)) = True Then
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText, My.Resources.CommandResources.PlayerCompletedLoopText)
                End If
              Else
                If (Await player.PlayPauseAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)) = True Then
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
                End If
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.PlayerFailedToPlayPauseItemColonText, mediaId))

            Case PlayersCommandTypeEnum.FadeToClosedItem
              '---------------------------------------------
              If player.State.IsPlaying = True Then
                ' For the item form the duration sits in slot 3, after the mediaId. A non-playing
                ' player is closed immediately instead.
                Dim fadeDuration = TimeSpan.FromMilliseconds(Val(parametersArray(3)))
                If (Await player.FadeAsync(player.State.PlayedTimeActual,
                                          fadeDuration,
                                          -1,
                                          VolumeChangeReasonEnum.FadeOut).ConfigureAwait(False)) = True Then
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
                End If
              Else
                Await player.CloseAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)
                Debug("...success - closed")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.PlayerFailedToFadeOutItemColonText, mediaId))

            Case PlayersCommandTypeEnum.FadeToItem
              '-----------------------------------
              Dim fadeDuration = TimeSpan.FromMilliseconds(Val(parametersArray(3)))
              Dim newVolumePercent As Single
              If Single.TryParse(parametersArray(4), newVolumePercent) = False Then
                Debug("...failed, volumePercentage must be 0 to 100")
                Return New PerformResult(PerformResult.ResultEnum.CommonError, My.Resources.CommandResources.PlayerVolumepercentageMustBe0To100Text)
              End If

              If player.State.IsPlaying = True Then
                ' start a fade to the value specified
                If (Await player.FadeToAsync(player.State.PlayedTimeActual, fadeDuration, newVolumePercent, VolumeChangeReasonEnum.None).ConfigureAwait(False)) = True Then
                  Debug("...success")
                  Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
                End If
              Else
                ' not playing, change volume instantly
                player.CurrentVolume = newVolumePercent
                Debug("...success - set volume")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.PlayerFailedToFadetoitemColonText, mediaId))

            Case PlayersCommandTypeEnum.CloseItem
              '-------------------------------
              If (Await player.CloseAsync(PlayerEventArgs.ActionSourceEnum.FromUser).ConfigureAwait(False)) = True Then
                Debug("...success")
                Return New PerformResult(PerformResult.ResultEnum.NoErrorText)
              End If
              Debug("...failed")
              Return New PerformResult(PerformResult.ResultEnum.CommonError, String.Format(My.Resources.CommandResources.PlayerFailedToCloseItemColonText, mediaId))

            Case Else
              '---------------------------------------------
              Debug("...failed, unknown command")
              ' Reached by a verb that got through the first pass with no action case here; it is
              ' answered as InvalidVerb.
              Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(My.Resources.CommandResources.InvalidVerbColonText, objectVerb))

          End Select

      End Select

    End Function

  End Class

End Namespace
