' Carries out recorder commands that arrive as a text verb plus an array of text parameters and
' reports each outcome as a PerformResult. The first parameter picks the media engine: the
' application's own engine, or the engine of an open station. The verb then picks a branch. Count,
' Available and Status need nothing further. Every other verb needs a recorder index in the second
' parameter, and Record, Safe and MetaData need more. Each exit path pairs a debug exit message
' with its result, so new branches should keep that pairing.
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase
Imports GaldeLio.SmoothStream6
Imports Newtonsoft.Json

Namespace Commands
    Partial Public Class Processor
        Inherits ProcessorBase

        Public Overrides Function HandleRecorderCommand(ByVal objectVerb As String, ByVal parametersArray() As String) As PerformResult
            Const DEBUG_THIS_ROUTINE As DebugMode = CType(5, DebugMode)
            ___BRDebug.EnterMethod2(DEBUG_THIS_ROUTINE, "")
            ' Rejecting an empty or whitespace verb here means every later path has a verb to
            ' parse and to report in the unknown-command message.
            If String.IsNullOrWhiteSpace(objectVerb) Then
                ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, no Verb")
                Return New PerformResult(PerformResult.ResultEnum.NoVerb, CommandResources.NoVerbText)
            End If

            ' TryParse ignores case and its result is not checked. If the verb does not parse,
            ' recorderCommand keeps the enum's zero value, and the command is handled as whichever
            ' member has that value.
            Dim recorderCommand As RecorderCommandTypeEnum = Nothing
            [Enum].TryParse(objectVerb, True, recorderCommand)

            ' Replacing a missing array with an empty one lets the Count checks below run without
            ' null tests.
            If parametersArray Is Nothing Then parametersArray = {}

            ' Parameter 0 is always read as the station id, even for Count, Available and Status.
            ' With no parameters an empty string is passed, and a negative result selects the
            ' application-wide engine.
            Dim stationId As Integer = GetStationId(If(parametersArray.Count = 0, "", parametersArray(0)), False)
            Dim engine As MediaEngine
            If stationId < 0 Then
                engine = My.Application.MediaEngine
            Else
                Dim stationInfo As ActiveStationInfo = Nothing
                ' A station must already be in ActiveStations. The null-conditional check that
                ' follows also covers an entry that is present but holds Nothing, or a station
                ' that has no engine.
                If Not My.Application.ActiveStations.TryGetValue(stationId, stationInfo) Then
                    ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, station not open")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, DatabaseResources.StationNotOpenText)
                End If
                If stationInfo?.MediaEngine Is Nothing Then
                    ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, station does not have a Media Engine")
                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, CommandResources.StationDoesNotHaveMediaEngineText)
                End If
                engine = stationInfo.MediaEngine
            End If

            With engine
                Select Case recorderCommand
                    Case RecorderCommandTypeEnum.Count
                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "success")
                        ' Count returns the total number of recorder devices as the result value.
                        ' Available returns only the devices whose status is Available.
                        Return New PerformResult(PerformResult.ResultEnum.Success, "", .MediaRecorders.NumberDevices)

                    Case RecorderCommandTypeEnum.Available
                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "success")
                        Return New PerformResult(PerformResult.ResultEnum.Success, "", .MediaRecorders.GetAvailableDeviceCount(MediaDeviceBase.StatusBaseEnum.Available))

                    Case RecorderCommandTypeEnum.Status
                        ' The query runs lazily and is evaluated only when it is serialized.
                        ' StationId is always written as 0 here, whichever engine was chosen. A
                        ' recorder with no media item reports an empty title.
                        Dim recorderStatuses = From r As MediaRecorderAudio In .MediaRecorders.Devices.Values Select New RecorderStatusResult With {.RecorderIndex = r.Reference, .StationId = 0, .Status = r.Status,
                            .MediaId = r.MediaId, .ItemTitle = If(r.MediaItem Is Nothing, "", r.MediaItem.ItemTitle)}
                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "success")
                        Return New PerformResult(PerformResult.ResultEnum.Success, "", JsonConvert.SerializeObject(recorderStatuses))

                    Case Else
                        ' Every branch below reads at least parameter 0 (the station id), so an
                        ' empty array stops here with MissingParameters.
                        If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
                            ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, no parameters")
                            Return New PerformResult(PerformResult.ResultEnum.MissingParameters, GeneralResources.NoParametersText)
                        End If

                        Select Case recorderCommand
                            Case RecorderCommandTypeEnum.Eject,
                                RecorderCommandTypeEnum.Abandon,
                                RecorderCommandTypeEnum.Pause,
                                RecorderCommandTypeEnum.Resume,
                                RecorderCommandTypeEnum.WaitForLevel

                                Dim recorderIndex As Integer = 0
                                ' These five verbs need a station id and a recorder index, so a
                                ' count of 1 or less is rejected.
                                If parametersArray.Count <= 1 Then
                                    ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, missing parameters")
                                    Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.ParametersRequiredStationidRecorderindexText)
                                End If

                                ' Val reads the leading number and yields 0 for non-numeric text,
                                ' and that 0 then fails the range check. A fractional value is
                                ' rounded when it is stored in the Integer, so "2.5" becomes 2 and
                                ' "3.5" becomes 4.
                                recorderIndex = Val(parametersArray(1))
                                ' Recorder indexes are 1-based. With 4 devices, only 1 to 4 are
                                ' accepted.
                                If Not IsInRange(recorderIndex, 1, .MediaRecorders.NumberDevices) Then
                                    ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, invalid RecorderIndex:" & recorderIndex.ToString)
                                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, String.Format(CommandResources.RecorderInvalidRecorderindexColonText, recorderIndex))
                                End If

                                Dim recorder As MediaRecorderAudio = .MediaRecorders.Devices(recorderIndex)
                                Dim perf As Boolean = False
                                Select Case recorderCommand
                                    Case RecorderCommandTypeEnum.Eject
                                        ' Each action is tagged with the Command action source.
                                        ' The Boolean it returns decides between Success and
                                        ' FailedToExecute.
                                        perf = recorder.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command)
                                    Case RecorderCommandTypeEnum.Abandon
                                        perf = recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command)
                                    Case RecorderCommandTypeEnum.Pause
                                        perf = recorder.PauseRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command)
                                    Case RecorderCommandTypeEnum.Resume
                                        perf = recorder.ResumeRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command)
                                    Case RecorderCommandTypeEnum.WaitForLevel
                                        perf = recorder.WaitForLevel(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command)
                                End Select

                                If perf Then
                                    ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "success")
                                    Return New PerformResult(PerformResult.ResultEnum.Success)
                                End If

                                ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed")
                                ' The failure text names the verb through the enum's string
                                ' formatting, for example "Pause".
                                Return New PerformResult(PerformResult.ResultEnum.FailedToExecute, String.Format(CommandResources.FailedToExecuteCommand0FailedText, recorderCommand))

                            Case RecorderCommandTypeEnum.Safe,
                                RecorderCommandTypeEnum.Record

                                ' this routine handles both SAFE and RECORD commands
                                Dim recorderIndex As Integer = 0
                                ' mediaId stays 0 for Safe, because Safe takes no media id.
                                Dim mediaId As Integer = 0
                                If recorderCommand = RecorderCommandTypeEnum.Record Then
                                    ' Record needs station id, recorder index, media id and start
                                    ' mode, so at least 4 parameters.
                                    If parametersArray.Count <= 3 Then
                                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, missing parameters")
                                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.ParametersRequiredStationidRecorderindexMediaidStartmodeText)
                                    End If
                                    recorderIndex = Val(parametersArray(1))
                                    mediaId = Val(parametersArray(2))
                                    ' A media id of 0 covers both an explicit "0" and non-numeric
                                    ' text, because Val returns 0 for text.
                                    If mediaId = 0 Then
                                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, no mediaId specified")
                                        Return New PerformResult(PerformResult.ResultEnum.FailedToExecute, MediaResources.NoMediaIdSpecifiedText)
                                    End If

                                Else ' SAFE
                                    ' Safe needs only the station id and the recorder index.
                                    If parametersArray.Count <= 1 Then
                                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, missing parameters")
                                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.ParametersRequiredStationidRecorderindexText)
                                    End If
                                    recorderIndex = Val(parametersArray(1))
                                End If

                                ' An index of 0 means "choose one". First, a recorder that matches
                                ' the media id and is available for record is tried. For Safe the
                                ' media id is 0.
                                If (recorderIndex = 0) Then recorderIndex = .MediaRecorders.GetDeviceIndexByMediaId(mediaId, 0, MediaDeviceBase.StatusBaseEnum.AvailableForRecord)

                                If (recorderIndex = 0) Then
                                    ' If nothing matches, any available recorder for Main content
                                    ' is taken. For example, Record "1","0","1234","..." with no
                                    ' recorder tied to 1234 falls back to the first such free
                                    ' device, and fails only if none exists.
                                    recorderIndex = .MediaRecorders.GetAvailableDeviceIndex(MediaContentTypesEnum.Main)
                                    If (recorderIndex = 0) Then
                                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, no available Recorders")
                                        Return New PerformResult(PerformResult.ResultEnum.FailedToExecute, CommandResources.RecorderNoAvailableRecordersText)
                                    End If

                                Else
                                    ' Only an index given by the caller is range-checked. An index
                                    ' chosen automatically above is used as it was returned.
                                    If Not IsInRange(recorderIndex, 1, .MediaRecorders.NumberDevices) Then
                                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, invalid RecorderIndex:" & recorderIndex.ToString)
                                        Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, String.Format(CommandResources.RecorderInvalidRecorderindexColonText, recorderIndex))
                                    End If
                                End If

                                Dim recorder As MediaRecorderAudio = .MediaRecorders.Devices(recorderIndex)

                                If recorderCommand = RecorderCommandTypeEnum.Record Then
                                    ' RECORD 
                                    Dim startMode As SmoothStream6.AudioRecorderBase.RecordFileParams.StartModeEnum = SmoothStream6.AudioRecorderBase.RecordFileParams.StartModeEnum.NotSet
                                    ' The start mode must name a member of StartModeEnum (case
                                    ' ignored). On failure the reply lists the valid values,
                                    ' though the result code used is MissingParameters.
                                    If Not [Enum].TryParse(parametersArray(3), True, startMode) Then
                                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, invalid startMode: " & parametersArray(3))
                                        Return New PerformResult(PerformResult.ResultEnum.MissingParameters, String.Format(CommandResources.RecorderInvalidStartModeValidValuesColonText, GetValidRecorderStartModeString))
                                    End If

                                    ' The recording is started through DesktopAppShared using only
                                    ' the media id and the forced start mode. The recorder looked
                                    ' up above is not passed to this call.
                                    Dim recordMediaItemOptions = New DesktopAppShared.RecordMediaItemParams With {.ForceStartMode = startMode}
                                    ' GetAwaiter().GetResult blocks this thread until the async
                                    ' recording request finishes. Any exception it raises surfaces
                                    ' here unwrapped, not as an AggregateException.
                                    If DesktopAppShared.RecordMediaItemAsync(mediaId, recordMediaItemOptions).GetAwaiter.GetResult Then
                                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "success")
                                        Return New PerformResult(PerformResult.ResultEnum.Success)
                                    Else
                                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed")
                                        Return New PerformResult(PerformResult.ResultEnum.FailedToExecute, CommandResources.RecorderFailedToRecordText)
                                    End If

                                Else
                                    ' SAFE command so just switch the recorder to SAFE mode.
                                    If recorder.RequestRecordItem(New MediaRecorderAudio.RequestRecordItemParams,
                                        MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Command) Then
                                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "success")
                                        Return New PerformResult(PerformResult.ResultEnum.Success)
                                    Else
                                        ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed")
                                        Return New PerformResult(PerformResult.ResultEnum.FailedToExecute, CommandResources.RecorderFailedToRecordText)
                                    End If
                                End If

                            Case RecorderCommandTypeEnum.MetaData
                                ' The count check requires all four parameters, so artistName
                                ' below is always taken from parameter 3. The description in
                                ' parameter 4 is optional.
                                Const MIN_PARAMETER_COUNT = 4 ' stationId, recorderIndex, itemTitle, artistName 
                                Dim recorderIndex As Integer = 0
                                If parametersArray.Count < MIN_PARAMETER_COUNT Then
                                    ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, missing parameters")
                                    Return New PerformResult(PerformResult.ResultEnum.MissingParameters, CommandResources.ParametersRequiredStationidRecorderindexItemtitleArtistnameText)
                                End If
                                recorderIndex = Val(parametersArray(1))
                                ' Appending "" turns a Nothing element into an empty string, so
                                ' the title is never Nothing.
                                Dim itemTitle As String = parametersArray(2) & ""
                                Dim artistName As String = If(parametersArray.Count >= 4, parametersArray(3), Nothing)
                                Dim itemDescription As String = If(parametersArray.Count >= 5, parametersArray(4), Nothing)
                                ' For MetaData only, an index of 0 (or non-numeric text) defaults
                                ' to recorder 1 instead of triggering automatic selection.
                                If recorderIndex = 0 Then recorderIndex = 1
                                If Not IsInRange(recorderIndex, 1, .MediaRecorders.NumberDevices) Then
                                    ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, invalid RecorderIndex:" & recorderIndex.ToString)
                                    Return New PerformResult(PerformResult.ResultEnum.InvalidParameters, String.Format(CommandResources.RecorderInvalidRecorderindexColonText, recorderIndex))
                                End If
                                Dim recorder As MediaRecorderAudio = .MediaRecorders.Devices(recorderIndex)
                                ' Metadata can be changed only on a recorder that is in use. An
                                ' Available recorder has nothing to annotate.
                                If recorder.Status = MediaRecorderAudio.StatusEnum.Available Then
                                    ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "recorder is not recording")
                                    Return New PerformResult(PerformResult.ResultEnum.FailedToExecute, CommandResources.RecorderNotRecordingText)
                                End If

                                ' The recorder's current media item is edited in place. Setting
                                ' ItemTitleId to 0 marks the new title as not linked to an
                                ' existing title record.
                                With recorder.MediaItem
                                    .ItemTitle = itemTitle
                                    .ItemTitleId = 0
                                    If artistName IsNot Nothing Then
                                        ' Only the first artist is replaced, and its ArtistId is
                                        ' cleared in the same way as the title's. Any further
                                        ' artists are left as they are. If the item has no
                                        ' artists, one is added with id 0.
                                        If .Artists.Count >= 1 Then
                                            .Artists(0).ArtistName = artistName
                                            .Artists(0).ArtistId = 0
                                        Else
                                            .AddArtist(0, artistName)
                                        End If
                                    End If
                                    ' The existing description is kept unless a fifth parameter
                                    ' was supplied.
                                    If itemDescription IsNot Nothing Then
                                        .ItemDescription = itemDescription
                                    End If
                                End With
                                ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "success")
                                Return New PerformResult(PerformResult.ResultEnum.Success)
                        End Select

                End Select
                ' This is reached only when the parsed verb matches none of the inner cases. Every
                ' verb that passes the parameter check enters the outer Case Else, so verbs fall
                ' through to here only from the inner Select.
                ___BRDebug.ExitMethod2(DEBUG_THIS_ROUTINE, "failed, unknown Command verb:" & objectVerb)
                Return New PerformResult(PerformResult.ResultEnum.UnknownCommand, String.Format(CommandResources.UnknownCommandVerbColon0Text, objectVerb))

            End With

        End Function

    End Class

End Namespace
