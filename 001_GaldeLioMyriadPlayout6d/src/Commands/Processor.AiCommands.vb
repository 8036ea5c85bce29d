' Handles the AI command verbs sent to the playout processor. A verb is matched case-insensitively
' and sent to a branch that reads a station's AI voice-link settings, lists its voices, renders a
' script, produces or reuses rendered media, or asks the configured GPT service to rewrite a
' script. Each station-based branch resolves the shared playout log from parameter zero, and a
' missing aiVoiceLink counts as an invalid station, so that settings object gates all the work.
' Asynchronous calls are awaited with GetAwaiter.GetResult, so the command thread blocks until the
' script, media or GPT reply is ready. Each Return is preceded by a Debug_ExitMethod call matching
' the Debug_EnterMethod at the start.
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DebugPosition
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands

  Partial Public Class Processor
    Inherits ProcessorBase

    ''' <summary>
    ''' Returns early for a cloud storage connection and for a blank verb before any parsing, so
    ''' those two results apply even to verbs that would not be recognised.
    ''' </summary>
    Public Overrides Function HandleAiCommand(objectVerb As String, parametersArray() As String) As PerformResult
      Debug_EnterMethod()
      If AzureMethods.AzureStorage.IsConnected Then
        Debug_ExitMethod("failed, AI Commands are not supported in Myriad Cloud")
        Return New PerformResult(PerformResult.ResultEnum.ThisCommandNotSupportedInMyriadCloud, CommandResources.ThisCommandNotSupportedInMyriadCloudText)
      End If
      If String.IsNullOrWhiteSpace(objectVerb) Then
        Debug_ExitMethod("failed, no Verb")
        Return New PerformResult(PerformResult.ResultEnum.NoVerb, CommandResources.NoVerbText)
      End If

      Dim commandType As AiCommandTypeEnum = 0
      ' TryParse ignores case, so "createaimedia" selects CreateAiMedia. A verb that fails to
      ' parse leaves commandType at zero, and when no Case matches, control drops out of the
      ' Select to the InvalidVerb result at the end.
      [Enum].TryParse(objectVerb, True, commandType)

      ' Fetched once up front, but only the two media-creating branches use it.
      Dim media As MyriadMedia = My.Application.MyriadDatabase.Media

      Select Case commandType

        Case AiCommandTypeEnum.GetStationDefaultVoice
          ' Parameter zero is the station identifier; GetStationId turns it into the integer used
          ' to look up the shared playout log.
          If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            Debug_ExitMethod("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.NoParameters, Localisation.My.Resources.GeneralResources.NoParametersText)
          End If
          Dim stationId As Integer = GetStationId(parametersArray(0), True)
          If parametersArray.Count < 1 Then
            Debug_ExitMethod("failed, missing stationId")
            Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationIdText)
          End If
          ' Because of the null-conditional chain, a missing log, missing station settings or
          ' missing aiVoiceLink all end as the same InvalidStationId result.
          Dim myriadLog As MyriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
          Dim aiVoiceLink As StationSettings.AiVoiceLinkSettingsClass = myriadLog?.StationSettings?.aiVoiceLink
          If aiVoiceLink Is Nothing Then
            Debug_ExitMethod("failed, station could not be found")
            Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, DatabaseResources.InvalidStationIdText)
          End If

          ' Source and rate are copied for every source. The reference, and for Azure also the
          ' style, come from the provider-specific setting chosen below. A source with no Case
          ' here, such as None, returns an object with only source and rate set.
          Dim voiceInfo As New DefaultVoiceInformation With
                {
                  .VoiceSource = aiVoiceLink.VoiceSource,
                  .VoiceRate = aiVoiceLink.VoiceRate
                }
          With aiVoiceLink
            Select Case .VoiceSource
              Case StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum.Azure
                voiceInfo.VoiceReference = .AzureVoiceReference
                voiceInfo.VoiceStyle = .AzureVoiceStyle

              Case StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum.ElevenLabs
                voiceInfo.VoiceReference = .ElevenLabsVoiceReference

              Case StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum.local
                voiceInfo.VoiceReference = .LocalVoiceReference

              Case Else
            End Select
          End With

          Debug_ExitMethod()
          Return New PerformResult(PerformResult.ResultEnum.Success, objectResult:=voiceInfo)

        Case AiCommandTypeEnum.GetStationAvailableVoices
          If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
            Debug_ExitMethod("failed, no parameters")
            Return New PerformResult(PerformResult.ResultEnum.NoParameters, Localisation.My.Resources.GeneralResources.NoParametersText)
          End If
          Dim stationId As Integer = GetStationId(parametersArray(0), True)
          If parametersArray.Count < 1 Then
            Debug_ExitMethod("failed, missing stationId")
            Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationIdText)
          End If
          Dim myriadLog As MyriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
          Dim aiVoiceLink As StationSettings.AiVoiceLinkSettingsClass = myriadLog?.StationSettings?.aiVoiceLink
          If aiVoiceLink Is Nothing Then
            Debug_ExitMethod("failed, station could not be found")
            Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, DatabaseResources.InvalidStationIdText)
          End If

          ' The factory picks the generator that matches the station's voice settings; when it
          ' returns nothing the command fails without listing voices.
          Dim voiceProvider As AiVoiceLinkGeneratorBase = AiVoiceLinkGeneratorFactory.GetVoiceLinkGenerator(My.Application.MyriadDatabase, stationId, aiVoiceLink)
          If voiceProvider Is Nothing Then
            Debug_ExitMethod("failed, could not get the voice provider from the factory")
            Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.CouldNotFindVoiceProviderText)
          End If

          ' The payload is the list of voices grouped by locale. If the result wrapper or its list
          ' is Nothing, the command still reports Success with a Nothing payload.
          Dim availableVoices As ObjectResult(Of List(Of VoicesByLocale)) = voiceProvider.GetAvailableVoicesAsync(False, DirectCast(My.Application.MyriadDatabase, MyriadDatabaseBase).DatabaseName, stationId).GetAwaiter.GetResult
          Debug_ExitMethod()
          Return New PerformResult(PerformResult.ResultEnum.Success, objectResult:=availableVoices?.Result)

        Case AiCommandTypeEnum.CreateAiScript
          ' Parameters are the station id and the script text, with an optional third Boolean that
          ' sets the render flag.
          If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
            Debug_ExitMethod("failed, missing stationId/script")
            Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationidScriptText)
          End If
          Dim stationId As Integer = GetStationId(parametersArray(0), True)
          Dim myriadLog As MyriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
          Dim aiVoiceLink As StationSettings.AiVoiceLinkSettingsClass = myriadLog?.StationSettings?.aiVoiceLink
          If aiVoiceLink Is Nothing Then
            Debug_ExitMethod("failed, station could not be found")
            Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, DatabaseResources.InvalidStationIdText)
          End If

          Dim script As String = parametersArray(1)
          Dim renderScript As Boolean = False
          ' Boolean.TryParse accepts only true or false text in any case, so "1" or "yes" leave
          ' renderScript False, the same as an absent third parameter.
          If parametersArray.Count > 2 Then Boolean.TryParse(parametersArray(2), renderScript)

          ' A temporary log item, stamped with the current UTC time and typed AiVoiceLink, carries
          ' the script through the playout log's generator; this code does not add it to any log.
          Dim logItem As New LogItem(Date.UtcNow) With {.ItemType = MyriadItemTypes.AiVoiceLink}
          ' A single section holds the unrendered script text.
          Dim aiVoiceLinkItem As New AiVoiceLinkItem(logItem) With
                {
                  .Sections = New List(Of AiVoiceLinkSection)(New AiVoiceLinkSection() {New AiVoiceLinkSection(script)})
                }
          ' The generator fills the item in place, so the script returned below is read back from
          ' aiVoiceLinkItem rather than from aiResult.
          Dim aiResult As BooleanResult = myriadLog.GenerateAiVoiceLinkScriptAsync(logItem, aiVoiceLinkItem, Nothing, True, True, renderScript, MyriadLog.GenerateAiVoiceLinkScriptReason.SendCommand, Nothing).GetAwaiter.GetResult

          ' A Nothing or False result both become Failed; the null-conditional keeps the message
          ' formatting working when aiResult itself is Nothing.
          If aiResult Is Nothing OrElse Not aiResult.Result Then
            Debug_ExitMethod("failed to generate script " & aiResult?.FailOrExceptionMessage)
            Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(CommandResources.FailedToCreateAiScriptColonText, aiResult?.FailOrExceptionMessage))
          End If

          Debug_ExitMethod()
          Return New PerformResult(PerformResult.ResultEnum.Success, objectResult:=aiVoiceLinkItem.GetScriptText)

        Case AiCommandTypeEnum.CreateAiMedia, AiCommandTypeEnum.CreateRenderCacheAiMedia
          ' Parameters are station id, script and media id, then optional voice name, language and
          ' speed in positions three to five. The render-cache variant also allows an empty
          ' script, which deletes the item, and reuses an already rendered item whose script note
          ' matches.
          If parametersArray Is Nothing OrElse parametersArray.Count < 3 Then
            Debug_ExitMethod("failed, missing stationId/script/mediaId")
            Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationidScriptMediaidText)
          End If

          ' Get the MyriadLog and check they have told us the VoiceSource for this Station.
          Dim stationId As Integer = GetStationId(parametersArray(0), True)
          Dim myriadLog As MyriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
          Dim aiVoiceLink As StationSettings.AiVoiceLinkSettingsClass = myriadLog?.StationSettings?.aiVoiceLink
          If aiVoiceLink Is Nothing Then
            Debug_ExitMethod("failed, station could not be found")
            Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, DatabaseResources.InvalidStationIdText)
          End If
          ' A station with no voice source is rejected before the media id or script are examined.
          If aiVoiceLink.VoiceSource = StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum.None Then
            Debug_ExitMethod("failed, station does not have a VoiceSource")
            Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, CommandResources.AiVoiceLinkSettingsAreNotConfiguredForSpecifiedStationText)
          End If

          ' Val reads the leading number and ignores trailing text, so "125abc" gives 125 and
          ' "abc" gives 0. The Double is then converted to Integer with banker's rounding, so
          ' "12.5" becomes 12.
          Dim mediaId As Integer = Val(parametersArray(2))
          If Not media.IsMediaIdValid(mediaId) Then
            Debug_ExitMethod("failed, invalid mediaId")
            Return New PerformResult(PerformResult.ResultEnum.InvalidMediaId, MediaResources.InvalidMediaIdText)
          End If

          Dim script As String = parametersArray(1)
          ' An empty script deletes the media only for CreateRenderCacheAiMedia; CreateAiMedia
          ' needs a script. The mediaId has already passed IsMediaIdValid.
          If String.IsNullOrWhiteSpace(script) Then
            If commandType <> AiCommandTypeEnum.CreateRenderCacheAiMedia Then
              Debug_ExitMethod("failed, missing script")
              Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationidScriptMediaidText)
            End If
            ' Having nothing for Script is legal if commandType is CreateRenderCacheAiMedia, this command is removing this item from the Render Cache
            Dim deleted As Boolean = media.DeleteItemAsync(mediaId, Nothing, True).GetAwaiter.GetResult()
            Debug_ExitMethod("delete item result: " & deleted.ToString)
            Return New PerformResult(PerformResult.ResultEnum.Success, objectResult:=deleted)
          End If

          Dim card As String = ""
          Dim language As String = ""
          Dim speed As Double? = Nothing
          ' The voice name is resolved to a provider reference by looking it up in the provider's
          ' available voices. If the provider or its list is Nothing, card stays ""; if the name
          ' is not found, card becomes Nothing.
          If parametersArray.Count >= 4 Then
            Dim voiceName As String = parametersArray(3)
            If Not String.IsNullOrWhiteSpace(voiceName) Then
              Dim voiceProvider As AiVoiceLinkGeneratorBase = AiVoiceLinkGeneratorFactory.GetVoiceLinkGenerator(My.Application.MyriadDatabase, myriadLog.StationId, aiVoiceLink)
              If voiceProvider IsNot Nothing Then
                Dim availableVoices As ObjectResult(Of List(Of VoicesByLocale)) = voiceProvider.GetAvailableVoicesAsync(False, DirectCast(My.Application.MyriadDatabase, MyriadDatabaseBase).DatabaseName, stationId).GetAwaiter.GetResult
                If availableVoices?.Result IsNot Nothing Then
                  Dim voice As VoiceInfo = AiVoiceLinkGeneratorBase.GetVoiceInfoByName(voiceName, availableVoices.Result)
                  card = voice?.Reference
                End If
              End If
            End If
          End If
          ' Language is passed through as given; a blank or absent fifth parameter keeps it "".
          If parametersArray.Count >= 5 Then
            If Not String.IsNullOrWhiteSpace(parametersArray(4)) Then
              language = parametersArray(4)
            End If
          End If
          If parametersArray.Count >= 6 Then
            If Not String.IsNullOrWhiteSpace(parametersArray(5)) Then
              Dim speed_double As Double = 0
              ' Parsing uses the current culture. Zero is treated as no speed, and text that fails
              ' to parse also leaves speed Nothing; "1.2" gives 1.2 where the decimal separator is
              ' a dot.
              If Double.TryParse(parametersArray(5), speed_double) Then
                If speed_double = 0 Then
                  speed = Nothing
                Else
                  speed = speed_double
                End If
              End If
            End If
          End If

          Dim logItem As New LogItem(Date.UtcNow) With
                {
                  .MediaId = mediaId,
                  .ItemType = MyriadItemTypes.AiVoiceLink
                }
          ' The section is built from the resolved card, language and speed, with the raw script
          ' in ScriptText, so the generator renders it under those voice settings.
          Dim aiVoiceLinkItem As New AiVoiceLinkItem(logItem) With
                {
                  .Sections = New List(Of AiVoiceLinkSection)(New AiVoiceLinkSection() {New AiVoiceLinkSection(card, language, speed) With {.ScriptText = script}})
                }
          ' The render flag is fixed at False here, unlike CreateAiScript, where the caller
          ' chooses it.
          Dim aiResult As BooleanResult = myriadLog.GenerateAiVoiceLinkScriptAsync(logItem, aiVoiceLinkItem, Nothing, True, True, False, MyriadLog.GenerateAiVoiceLinkScriptReason.SendCommand, Nothing).GetAwaiter.GetResult

          If aiResult Is Nothing OrElse Not aiResult.Result Then
            Debug_ExitMethod("failed to generate script " & aiResult?.FailOrExceptionMessage)
            Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(CommandResources.FailedToCreateAiScriptColonText, aiResult?.FailOrExceptionMessage))
          End If
          ' The rendered script becomes the log item's title before the log item is handed to
          ' media generation.
          logItem.ItemTitle = aiVoiceLinkItem.GetScriptText

          If commandType = AiCommandTypeEnum.CreateRenderCacheAiMedia Then
            ' Get the Media from the Render Cache
            Dim mediaItem As MediaItem = media.ReadItem(mediaId, stationId, MediaItemAdditionalInfoEnum.Notes, False, True)
            If mediaItem IsNot Nothing Then
              Dim note As MediaNote = mediaItem.GetFirstAvailableNote(NoteType.NotesTypeEnum.Script)
              ' VB string comparison treats Nothing as empty, so a missing note or empty note text
              ' fails the first test. The match ignores case, so "Hello World" equals "hello
              ' world", and a match returns the cached item without generating new audio.
              If note?.Notes > "" AndAlso note.Notes.Equals(aiVoiceLinkItem.GetScriptText, StringComparison.InvariantCultureIgnoreCase) Then
                ' Media is already rendered in the Render Cache with a matching script, return this value.
                Debug_ExitMethod()
                Return New PerformResult(PerformResult.ResultEnum.Success, objectResult:=mediaItem)
              End If
            End If
          End If

          ' Media is generated from the same log item and sections that produced the script; a
          ' Nothing media item in the result counts as failure.
          Dim media_result As ObjectResult(Of MediaItem) = myriadLog.GenerateAiVoiceLinkMediaAsync(logItem, aiVoiceLinkItem, Nothing).GetAwaiter.GetResult
          If media_result?.Result Is Nothing Then
            Debug_ExitMethod("failed to generate media " & media_result?.FailOrExceptionMessage)
            Return New PerformResult(PerformResult.ResultEnum.Failed, String.Format(CommandResources.FailedToCreateAiMedia0Text, media_result?.FailOrExceptionMessage))
          End If

          Debug_ExitMethod()
          Return New PerformResult(PerformResult.ResultEnum.Success, objectResult:=media_result?.Result)

        Case AiCommandTypeEnum.RewriteScriptWithGpt
          ' Parameters are the station id and the script; the station must also have a GPT source
          ' configured.
          If parametersArray Is Nothing OrElse parametersArray.Count < 2 Then
            Debug_ExitMethod("failed, missing stationId/script")
            Return New PerformResult(PerformResult.ResultEnum.ParametersRequired, CommandResources.ParametersRequiredStationidScriptText)
          End If

          Dim stationId As Integer = GetStationId(parametersArray(0), True)
          Dim myriadLog As MyriadLog = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
          Dim aiVoiceLink As StationSettings.AiVoiceLinkSettingsClass = myriadLog?.StationSettings?.aiVoiceLink
          If aiVoiceLink Is Nothing Then
            Debug_ExitMethod("failed, station could not be found")
            Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, DatabaseResources.InvalidStationIdText)
          End If
          If aiVoiceLink.GptSource = StationSettings.AiVoiceLinkSettingsClass.GptSourceEnum.None Then
            Debug_ExitMethod("failed, station does not have GPT configured")
            Return New PerformResult(PerformResult.ResultEnum.InvalidStationId, CommandResources.AiGptSettingsAreNotConfiguredForSpecifiedStationText)
          End If

          Dim gptScript As String = parametersArray(1)

          ' Check if the given script contains variables
          If gptScript > "" AndAlso gptScript.IndexOf("{", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            ' Create an AiVoiceLink to render the given Script
            Dim logItem As New LogItem(Date.UtcNow) With {.ItemType = MyriadItemTypes.AiVoiceLink}
            Dim aiVoiceLinkItem As New AiVoiceLinkItem(logItem) With
                  {
                    .Sections = New List(Of AiVoiceLinkSection)(New AiVoiceLinkSection() {New AiVoiceLinkSection(gptScript)})
                  }
            Dim aiResult As BooleanResult = myriadLog.GenerateAiVoiceLinkScriptAsync(logItem, aiVoiceLinkItem, Nothing, True, True, False, MyriadLog.GenerateAiVoiceLinkScriptReason.SendCommand, Nothing).GetAwaiter.GetResult
            ' A Nothing aiResult makes the Boolean? test Nothing, which If treats as False,
            ' keeping the raw script.
            If aiResult?.Result Then
              ' Use the rendered script for rewriting
              gptScript = aiVoiceLinkItem.GetScriptText
            End If
          End If

          ' Remove any {NEXT_*} prefix and replace with "Information about the next song"
          For Each prefix As String In MyriadLog.NextItemPrefixes
            ' CompareMethod.Text replaces each prefix regardless of case. VB Replace returns
            ' Nothing for an empty input string, and the If turns that back into "" so the
            ' concatenation below works on a string.
            gptScript = If(Replace(gptScript, prefix, CommandResources.AiInformationAboutNextSongText, , , CompareMethod.Text), "")
          Next

          ' Add Create Instruction
          gptScript &= vbCrLf & CommandResources.CreateAiScriptUsingAboveInformationText

          ' Only the GPT call is inside the Try; exceptions from the blocking script render above
          ' pass to the caller.
          Try
            Dim cancel As New CancellationTokenSource
            ' The assembled prompt, ending with the create instruction, goes to the station's
            ' configured GPT service, and the call blocks until the reply text arrives.
            Dim aiResult As String = myriadLog.GetOpenAiChatResponseAsync(aiVoiceLink, gptScript, "", True, Nothing, cancel.Token).GetAwaiter.GetResult

            ' A reply of only whitespace counts the same as no reply.
            If String.IsNullOrWhiteSpace(aiResult) Then
              Debug_ExitMethod("GPT did not return a script")
              Return New PerformResult(PerformResult.ResultEnum.Failed, CommandResources.GptDidNotReturnScriptText)
            End If

            Debug_ExitMethod()
            Return New PerformResult(PerformResult.ResultEnum.Success, objectResult:=aiResult)

          Catch ex As Exception
            ' ReportError builds the message returned as the Failed text, so an exception from the
            ' GPT call becomes an ordinary result rather than propagating.
            Dim errorText As String = ReportError(CommandResources.SendingScriptToGptToBeRewrittenErrorText, ex, True)
            Debug_ExitMethod("Failed")
            Return New PerformResult(PerformResult.ResultEnum.Failed, errorText)
          End Try

      End Select

      ' Reached when no Case matched the parsed verb; the message includes the verb text exactly
      ' as received.
      Debug_ExitMethod("failed, unknown command")
      Return New PerformResult(PerformResult.ResultEnum.InvalidVerb, String.Format(CommandResources.InvalidVerbColonText, objectVerb))
    End Function

  End Class

End Namespace
