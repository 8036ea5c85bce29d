' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: the text
' command processor base that part 001's Commands.Processor derives from, its results and the
' executioner that runs a command text. The plain text work is done for real: a command text is
' one command a line, "OBJECT VERB|parameter|parameter...", and each line goes to the handler of
' its object (COMMANDS, PLAYERS, SYSTEM ...); a handler the processor does not override answers
' that the command is not supported. The maker's script engine for version-6 scripts is not here.
Imports System.ComponentModel
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadPlayoutCore6.Commands

    ''' <summary>The outcome of a command, sent back to its caller as JSON.</summary>
    Public Class PerformResult

        ''' <summary>Values under 100 are successes.</summary>
        Public Enum ResultEnum
            [None] = 0
            [Success] = 1
            [OK] = 2
            [CommandOk] = 3
            [CommandSuccess] = 4
            [Completed] = 5
            [Loaded] = 6
            [NoErrorText] = 7
            [Registered] = 8
            [ReturnValue] = 9
            [Ignored] = 10
            [NotApplicable] = 11
            [AudioIsNotValid] = 100
            [BadVerb] = 101
            [CancelBypassed] = 102
            [CommandFailed] = 103
            [CommandUnrecognised] = 104
            [CommonError] = 105
            [CueFailure] = 106
            [Custom] = 107
            [DidNotRunDuringShutdown] = 108
            [Exception] = 109
            [Failed] = 110
            [FailedIllegalParameter] = 111
            [FailedInvalidSetting] = 112
            [FailedParameterInvalid] = 113
            [FailedParameterMissing] = 114
            [FailedStationOffAirOrAudioEngineOffline] = 115
            [FailedToExecute] = 116
            [FailedToRun] = 117
            [FailedUnknownCommand] = 118
            [FailedVerbInvalid] = 119
            [FailedVerbMissing] = 120
            [Failed_BadVerb] = 121
            [Failed_InvalidParameter] = 122
            [Failed_NoVerb] = 123
            [Failed_PlayerIndexOutOfRange] = 124
            [Failure] = 125
            [InvalidFailure] = 126
            [InvalidMediaId] = 127
            [InvalidParameterValues] = 128
            [InvalidParameters] = 129
            [InvalidStationId] = 130
            [InvalidSyntax] = 131
            [InvalidVerb] = 132
            [MissingParam] = 133
            [MissingParameters] = 134
            [MissingVerb] = 135
            [MyriadDbRecordNotFound] = 136
            [NeedsParamsFailure] = 137
            [NoParameters] = 138
            [NoVerb] = 139
            [NoVerbFailure] = 140
            [NotAvailable] = 141
            [NotImplemented] = 142
            [ParameterError] = 143
            [ParametersRequired] = 144
            [SpecificParamInvalid] = 145
            [StationIdMissing] = 146
            [StationIdNotValidOrStationNotOpen] = 147
            [StationNotFound] = 148
            [StationNotHere] = 149
            [ThisCommandNotSupportedInMyriadCloud] = 150
            [UnknownCommand] = 151
            [UnknownCommandFailure] = 152
            [UnknownVerb] = 153
            [UnsupportedCommand] = 154
            [VerbMissing] = 155
            [WrongContext] = 156
        End Enum

        Public Property Result As ResultEnum
        Public Property ResultMessage As String = ""
        Public Property ReturnValue As Object

        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return Result < 100
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>A result; objectResult is the value it returns (ReturnValue).</summary>
        Public Sub New(result As ResultEnum, Optional resultMessage As String = "", Optional objectResult As Object = Nothing)
            Me.Result = result
            Me.ResultMessage = If(resultMessage, "")
            Me.ReturnValue = objectResult
        End Sub

        Public Sub New(success As Boolean, Optional resultMessage As String = "", Optional returnValue As Object = Nothing)
            Me.New(If(success, ResultEnum.Success, ResultEnum.Failed), resultMessage, returnValue)
        End Sub

        Public Shared Function Failed(format As String, ParamArray args() As Object) As PerformResult
            Return New PerformResult(ResultEnum.Failed, If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args)))
        End Function

        Public Overrides Function ToString() As String
            Return If(ResultMessage > "", $"{Result}: {ResultMessage}", Result.ToString)
        End Function

    End Class

    ''' <summary>The verbs of each command object.</summary>
    Public Enum AiCommandTypeEnum
        [Unknown]
        [CreateAiMedia]
        [CreateAiScript]
        [CreateRenderCacheAiMedia]
        [GetStationAvailableVoices]
        [GetStationDefaultVoice]
        [RewriteScriptWithGpt]
    End Enum

    Public Enum CommandsCommandTypeEnum
        [Unknown]
        [End]
        [GetList]
        [Read]
        [Wait]
        [WriteAndRead]
        [WriteZValue]
    End Enum

    Public Enum ExternalCommandTypeEnum
        [Unknown]
        [ExternalOpen]
        [Open]
    End Enum

    Public Enum FavouriteCommandTypeEnum
        [NotSet]
        [Cue]
        [Fire]
    End Enum

    Public Enum HardwareCommandTypeEnum
        [Unknown]
        [hwls]
        [hwp]
        [hwpulse]
    End Enum

    Public Enum LogCommandTypeEnum
        [Unknown]
        [Autoschedule]
        [Copyhour]
        [Deletehour]
        [Mergeadvertlog]
        [Removeadverts]
        [SetHourChainType]
    End Enum

    Public Enum MediaCommandTypeEnum
        [Unknown]
        [CopyItem]
        [DeleteMedia]
        [Exists]
        [ImportFile]
        [IsInUse]
        [MoveItem]
        [NextToPlay]
        [ReadNote]
        [WriteFirstNote]
    End Enum

    Public Enum OnAirCommandTypeEnum
        [Unknown]
        [DisableInfoStreams]
        [EnableInfoStreams]
        [GetNowPlaying]
        [GetOcp]
        [GetOcpLogItems]
        [GetShowInfo]
        [GetStatus]
        [Release]
        [Request]
        [SetNowPlaying]
        [SetOcp]
        [SetShowInfo]
    End Enum

    Public Enum PlayersCommandTypeEnum
        [Unknown]
        [CancelLoop]
        [CancelLoopitem]
        [Close]
        [CloseAll]
        [CloseItem]
        [FadeTo]
        [FadeToClosed]
        [FadeToClosedItem]
        [FadeToItem]
        [MuteAll]
        [NumberPlayers]
        [NumberPlayersAvailable]
        [Pause]
        [PauseItem]
        [Play]
        [PlayCommandRun]
        [PlayRun]
        [QuickCueItem]
        [QuickPlayCommandRun]
        [QuickPlayItem]
        [QuickPlayRun]
        [ReCue]
        [SetDucked]
        [SetPreviewMode]
        [SetVolume]
        [Status]
        [UnMuteAll]
    End Enum

    Public Enum QaeCommandTypeEnum
        [Unknown]
        [CancelSmartTransfer]
        [ChangeItemChainType]
        [ChangeMode]
        [CloseCompletingItems]
        [DumpItem]
        [FadeCompletingItems]
        [FillToNow]
        [GoPressed]
        [QueryMode]
        [QueryStatus]
        [RequestSmartTransferToLocation]
        [ToggleItemChainType]
        [ToggleMode]
    End Enum

    Public Enum RecorderCommandTypeEnum
        [Unknown]
        [Abandon]
        [Available]
        [Count]
        [Eject]
        [MetaData]
        [Pause]
        [Record]
        [Resume]
        [Safe]
        [Status]
        [WaitForLevel]
    End Enum

    Public Enum RemoteCommandTypeEnum
        [Unknown]
        [ACTCMD]
        [ACTTCP]
        [ACTUDP]
        [FTPDWN]
        [GETREQUEST]
    End Enum

    Public Enum SplitsCommandTypeEnum
        [none]
        [cuesplitBreak]
        [cuesplitGroup]
        [dumpallsplitBreaks]
        [dumpsplitBreak]
        [dumpsplitGroup]
        [dumpsplitGroups]
        [playcurrentsplitBreak]
        [playsplitBreak]
        [playsplitGroup]
    End Enum

    Public Enum StationCommandTypeEnum
        [Unknown]
        [CloseStation]
        [GetOnAirController]
        [GetOnAirControllerName]
        [GetStationName]
        [OpenStation]
        [ReturnStationId]
        [StartAllEncoders]
        [StartEncoder]
        [StopAllEncoders]
        [StopEncoder]
    End Enum

    Public Enum SystemCommandTypeEnum
        [Unknown]
        [FileExists]
        [GetContactName]
        [GetFirstName]
        [GetLastName]
        [GetLocationDate]
        [GetLocationDateWithOffset]
        [GetLocationDayOfMonth]
        [GetLocationDayOfWeekName]
        [GetLocationDayOfWeekNumber]
        [GetLocationHour]
        [GetLocationIdentifier]
        [GetLocationMinute]
        [GetLocationMonth]
        [GetLocationSecond]
        [GetLocationYear]
        [GetLoginName]
        [GetPCName]
        [GetUTCDate]
        [GetUTCDateWithOffset]
        [GetUTCDayOfMonth]
        [GetUTCDayOfWeekName]
        [GetUTCDayOfWeekNumber]
        [GetUTCHour]
        [GetUTCMinute]
        [GetUTCMonth]
        [GetUTCSecond]
        [GetUTCYear]
        [IsMyriadLoggedIn]
        [IsMyriadLoggedInAs]
        [IsMyriadRunning]
        [PopUpMessage]
        [PopUpQuestion]
        [SendNotification]
    End Enum


    ''' <summary>Runs one command text through a processor and keeps its status and result.</summary>
    Public MustInherit Class ExecutionerBase

        Public Enum StatusEnum
            Idle = 0
            Launched = 1
            Running = 2
            Completed = 3
            Failed = 4
            Cancelled = 5
        End Enum

        Public Class StatusEventArgs
            Inherits EventArgs
            Public ReadOnly Property Status As StatusEnum
            Public Sub New(status As StatusEnum)
                _Status = status
            End Sub
        End Class

        Public Event StatusChanged(sender As Executioner, e As StatusEventArgs)

        Public Property Result As PerformResult
        Public Property Status As StatusEnum

        Protected Sub ChangeStatus(value As StatusEnum)
            Status = value
            RaiseEvent StatusChanged(TryCast(Me, Executioner), New StatusEventArgs(value))
        End Sub

    End Class

    Public Class Executioner
        Inherits ExecutionerBase

        Public ReadOnly Property Processor As ProcessorBase

        Public Sub New(processor As ProcessorBase)
            _Processor = processor
        End Sub

        ''' <summary>Runs each line of the text in turn; the last line's result is the result, and a failing line stops the run.</summary>
        Public Function PerformCommandText(commandText As String) As PerformResult
            ChangeStatus(StatusEnum.Running)
            Dim last As New PerformResult(PerformResult.ResultEnum.Completed)
            Try
                For Each line In ProcessorBase.SplitCommandLines(commandText)
                    last = Processor.PerformCommandLineAsync(line).GetAwaiter.GetResult
                    If last Is Nothing OrElse Not last.IsSuccess Then Exit For
                Next
            Catch ex As Exception
                last = New PerformResult(PerformResult.ResultEnum.Exception, ex.Message)
            End Try
            Result = last
            ChangeStatus(If(last IsNot Nothing AndAlso last.IsSuccess, StatusEnum.Completed, StatusEnum.Failed))
            Return last
        End Function

    End Class

    ''' <summary>One recorder's state, as RECORDER Status answers it (JSON).</summary>
    Public Class RecorderStatusResult
        Public Property RecorderIndex As Integer
        Public Property StationId As Integer
        Public Property Status As MyriadMediaEngineCore6.MediaRecorderAudio.StatusEnum
        Public Property MediaId As Integer
        Public Property ItemTitle As String = ""
    End Class

    ''' <summary>A command being run: what, from where, and when.</summary>
    Public Class RunningCommandInfo
        Public Property CommandText As String = ""
        Public Property CommandCaption As String = ""
        Public Property Source As ProcessorBase.CommandSourceEnum
        Public Property SourceReference As Integer
        Public Property StartDateTimeUtc As Date
        Public Property EndDateTimeUtc As Date
        Public Property MediaItem As MyriadMediaEngineCore6.MediaItem
        Public Property Executioner As Executioner
    End Class

    ''' <summary>
    ''' The command processor: splits command texts into lines and sends each line to the
    ''' handler of its object. The handlers are the processor's own; those it does not override
    ''' answer UnsupportedCommand.
    ''' </summary>
    Partial Public MustInherit Class ProcessorBase
        Implements INotifyPropertyChanged

        Public Enum CommandSourceEnum
            Unknown = 0
            COM = 1
            Serial = 2
            UDP = 3
            ViaTcp = 4
            HardwareInput = 5
            Station = 6
            MediaItem = 7
            Api = 8
        End Enum

        ''' <summary>A now-playing item in the reduced form commands send and take (JSON).</summary>
        Public Class SimpleNowPlayingItem
            Public Property MediaId As Integer
            Public Property Title As String = ""
            Public Property Artist As String = ""
            Public Property Duration As TimeSpan

            Public Sub New()
            End Sub

            Public Sub New(item As GaldeLio.MyriadDatabaseCore6.LogItem)
                If item Is Nothing Then Return
                MediaId = item.MediaId
                Title = If(item.ItemTitle, "")
                Artist = String.Join(", ", item.Artists.Select(Function(a) a.ArtistName))
                Duration = item.EffectiveMainLength
            End Sub

            ''' <summary>Writes the fields given over the log item's (an empty field leaves the item's).</summary>
            Public Sub FillLogItem(item As GaldeLio.MyriadDatabaseCore6.LogItem)
                If item Is Nothing Then Return
                If MediaId > 0 Then item.MediaId = MediaId
                If Title > "" Then item.ItemTitle = Title
                If Artist > "" Then
                    item.Artists.Clear()
                    item.Artists.Add(New MyriadMediaEngineCore6.ArtistInfo With {.ArtistName = Artist})
                End If
                If Duration > TimeSpan.Zero Then item.EffectiveMainLength = Duration
            End Sub
        End Class

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected ReadOnly MetricsWatcher As New Metrics.ObjectWatcher(Me)

        ''' <summary>The area the processor's debug-log lines are written under.</summary>
        Public Property DebugMode As DebugMode = DebugMode.Commands

        Protected Sub NotifyPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private Shared ReadOnly _CommandTypes As Tuple(Of String, Type)() = {
            Tuple.Create("AI", GetType(AiCommandTypeEnum)), Tuple.Create("COMMANDS", GetType(CommandsCommandTypeEnum)), Tuple.Create("EXTERNAL", GetType(ExternalCommandTypeEnum)),
            Tuple.Create("FAVOURITES", GetType(FavouriteCommandTypeEnum)), Tuple.Create("HARDWARE", GetType(HardwareCommandTypeEnum)), Tuple.Create("LOG", GetType(LogCommandTypeEnum)),
            Tuple.Create("MEDIA", GetType(MediaCommandTypeEnum)), Tuple.Create("ONAIR", GetType(OnAirCommandTypeEnum)), Tuple.Create("PLAYERS", GetType(PlayersCommandTypeEnum)),
            Tuple.Create("QAE", GetType(QaeCommandTypeEnum)), Tuple.Create("RECORDER", GetType(RecorderCommandTypeEnum)), Tuple.Create("REMOTE", GetType(RemoteCommandTypeEnum)),
            Tuple.Create("SPLITS", GetType(SplitsCommandTypeEnum)), Tuple.Create("STATION", GetType(StationCommandTypeEnum)), Tuple.Create("SYSTEM", GetType(SystemCommandTypeEnum))}

        ''' <summary>The help text "?" answers: the command format and the command objects.</summary>
        Public Shared Function GetAvailableCommandsText() As String
            Return "OBJECT VERB|parameter|..." & vbCrLf & String.Join(", ", _CommandTypes.Select(Function(t) t.Item1))
        End Function

        ''' <summary>Every command, as "OBJECT VERB".</summary>
        Public Shared Function GetAllCommands() As List(Of CommandDetailsStructure)
            Dim lines As New List(Of CommandDetailsStructure)
            For Each pair In _CommandTypes
                For Each verb In [Enum].GetNames(pair.Item2)
                    If verb <> "Unknown" AndAlso verb <> "NotSet" AndAlso verb <> "none" Then lines.Add(New CommandDetailsStructure With {.Command = pair.Item1 & " " & verb})
                Next
            Next
            Return lines
        End Function

        ''' <summary>The date intervals a command may name (Visual Basic's DateInterval: Day, Month, Hour ...).</summary>
        Public Shared Function GetValidDateIntervalString() As String
            Return String.Join(", ", [Enum].GetNames(GetType(DateInterval)))
        End Function

        ''' <summary>The automation modes a command may name.</summary>
        Public Shared Function GetValidQaeModesString() As String
            Return String.Join(", ", [Enum].GetNames(GetType(GaldeLio.MyriadDatabaseCore6.DbCoreShared.QaeModeEnum)))
        End Function

        ''' <summary>The chain types a command may name.</summary>
        Public Shared Function GetValidLogItemChainTypesString() As String
            Return String.Join(", ", [Enum].GetNames(GetType(GaldeLio.MyriadDatabaseCore6.LogItemChainTypeEnum)).Where(Function(n) n <> "XXX"))
        End Function

        ''' <summary>The recorder start modes a command may name.</summary>
        Public Shared Function GetValidRecorderStartModeString() As String
            Return String.Join(", ", [Enum].GetNames(GetType(GaldeLio.SmoothStream6.AudioRecorderBase.RecordFileParams.StartModeEnum)).Where(Function(n) n <> "NotSet"))
        End Function

        ''' <summary>The hardware line states a command may name, as "Off, On, ...".</summary>
        Public Shared Function GetValidHWLineStatesString() As String
            Return String.Join(", ", [Enum].GetNames(GetType(HardwareLineStateEnum)))
        End Function

        ''' <summary>The non-blank lines of a command text.</summary>
        Public Shared Function SplitCommandLines(commandText As String) As List(Of String)
            If String.IsNullOrEmpty(commandText) Then Return New List(Of String)
            Return commandText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf)).
                Select(Function(l) l.Trim).Where(Function(l) l > "").ToList
        End Function

        ''' <summary>Splits "OBJECT VERB|p1|p2" into its object, verb and parameters.</summary>
        Public Shared Sub ParseCommandLine(commandLine As String, ByRef commandObject As String, ByRef verb As String, ByRef parameters As String())
            Dim parts = If(commandLine, "").Trim.Split("|"c)
            Dim head = parts(0).Trim
            Dim space = head.IndexOf(" "c)
            If space < 0 Then
                commandObject = head
                verb = ""
            Else
                commandObject = head.Substring(0, space).Trim
                verb = head.Substring(space + 1).Trim
            End If
            parameters = parts.Skip(1).ToArray
        End Sub

        ''' <summary>Runs one line: hands its verb and parameters to its object's handler.</summary>
        Public Async Function PerformCommandLineAsync(commandLine As String) As Task(Of PerformResult)
            Dim commandObject As String = Nothing, verb As String = Nothing, parameters As String() = Nothing
            ParseCommandLine(commandLine, commandObject, verb, parameters)
            Select Case commandObject.ToUpperInvariant
                Case "?", "HELP" : Return New PerformResult(PerformResult.ResultEnum.Success, "", GetAvailableCommandsText)
                Case "AI" : Return HandleAiCommand(verb, parameters)
                Case "COMMANDS" : Return HandleCommandsCommand(verb, parameters)
                Case "EXTERNAL" : Return HandleExternalCommand(verb, parameters)
                Case "LAYOUTS" : Return HandleLayoutsCommand(verb, parameters)
                Case "LOG" : Return HandleLogCommand(verb, parameters)
                Case "LOGVIEW" : Return HandleLogViewCommand(verb, parameters)
                Case "MEDIA" : Return HandleMediaCommand(verb, parameters)
                Case "MEDIAITEMINFOVIEW" : Return HandleMediaItemInfoViewCommand(verb, parameters)
                Case "ONAIR" : Return HandleOnAirCommand(verb, parameters)
                Case "RECORDER" : Return HandleRecorderCommand(verb, parameters)
                Case "REMOTE" : Return HandleRemoteCommand(verb, parameters)
                Case "SEGEDITVIEW" : Return HandleSegEditViewCommand(verb, parameters)
                Case "SYSTEM" : Return HandleSystemCommand(verb, parameters)
                Case "FAVOURITES" : Return Await HandleFavouritesCommandAsync(verb, parameters)
                Case "HARDWARE" : Return Await HandleHardwareCommandAsync(verb, parameters)
                Case "MIXER" : Return Await HandleMixerCommandAsync(verb, parameters)
                Case "PADVIEW" : Return Await HandlePadViewCommandAsync(verb, parameters)
                Case "PLAYERS" : Return Await HandlePlayersCommandAsync(verb, parameters)
                Case "QAE" : Return Await HandleQaeCommandAsync(verb, parameters)
                Case "SPLITS" : Return Await HandleSplitsCommandAsync(verb, parameters)
                Case "STATION" : Return Await HandleStationCommandAsync(verb, parameters)
                Case Else : Return Await HandleLegacyCommandAsync(commandLine, "", "")
            End Select
        End Function

        Protected Shared Function NotSupported(commandObject As String) As PerformResult
            Return New PerformResult(PerformResult.ResultEnum.UnsupportedCommand, commandObject & " commands are not supported")
        End Function

        Public Overridable Function HandleAiCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("AI")
        End Function

        Public Overridable Function HandleCommandsCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("COMMANDS")
        End Function

        Public Overridable Function HandleExternalCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("EXTERNAL")
        End Function

        Public Overridable Function HandleLayoutsCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("LAYOUTS")
        End Function

        Public Overridable Function HandleLogCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("LOG")
        End Function

        Public Overridable Function HandleLogViewCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("LOGVIEW")
        End Function

        Public Overridable Function HandleMediaCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("MEDIA")
        End Function

        Public Overridable Function HandleMediaItemInfoViewCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("MEDIAITEMINFOVIEW")
        End Function

        Public Overridable Function HandleOnAirCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("ONAIR")
        End Function

        Public Overridable Function HandleRecorderCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("RECORDER")
        End Function

        Public Overridable Function HandleRemoteCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("REMOTE")
        End Function

        Public Overridable Function HandleSegEditViewCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("SEGEDITVIEW")
        End Function

        Public Overridable Function HandleSystemCommand(objectVerb As String, parametersArray() As String) As PerformResult
            Return NotSupported("SYSTEM")
        End Function

        Public Overridable Function HandleFavouritesCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(NotSupported("FAVOURITES"))
        End Function

        Public Overridable Function HandleHardwareCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(NotSupported("HARDWARE"))
        End Function

        Public Overridable Function HandleMixerCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(NotSupported("MIXER"))
        End Function

        Public Overridable Function HandlePadViewCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(NotSupported("PADVIEW"))
        End Function

        Public Overridable Function HandlePlayersCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(NotSupported("PLAYERS"))
        End Function

        Public Overridable Function HandleQaeCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(NotSupported("QAE"))
        End Function

        Public Overridable Function HandleSplitsCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(NotSupported("SPLITS"))
        End Function

        Public Overridable Function HandleStationCommandAsync(objectVerb As String, parametersArray() As String) As Task(Of PerformResult)
            Return Task.FromResult(NotSupported("STATION"))
        End Function


        ''' <summary>A line in none of the command objects (the old text commands): unknown unless overridden.</summary>
        Public Overridable Function HandleLegacyCommandAsync(commandLine As String, commandCaption As String, reason As String) As Task(Of PerformResult)
            Return Task.FromResult(New PerformResult(PerformResult.ResultEnum.UnknownCommand, commandLine))
        End Function

        ''' <summary>Starts a command text on an executioner and returns the executioner at once.</summary>
        Protected Overridable Function PerformCommand(commandText As String, commandCaption As String, source As CommandSourceEnum, sourceReference As Integer) As ExecutionerBase
            Dim ex As New Executioner(Me)
            Task.Run(Function() ex.PerformCommandText(commandText))
            Return ex
        End Function

        Public Overridable Function PerformMediaItemCommand(item As MyriadMediaEngineCore6.MediaItem, source As CommandSourceEnum, sourceReference As Integer) As ExecutionerBase
            Return PerformCommand(If(item?.CommandText, ""), "", source, sourceReference)
        End Function

        ''' <summary>The engine a processor's own PerformCommandAsync hands command texts to; made with the processor.</summary>
        Protected _playoutEngine As New PlayoutCommandEngine(Me)

        ''' <summary>Runs a command text and gives its result.</summary>
        Public Overridable Function PerformCommandAsync(commandText As String, commandCaption As String, source As CommandSourceEnum, sourceReference As Integer) As Task(Of PerformResult)
            Return Task.Run(Function() New Executioner(Me).PerformCommandText(commandText))
        End Function

        Public Overridable Function PerformMediaItemCommandAsync(item As MyriadMediaEngineCore6.MediaItem, source As CommandSourceEnum, sourceReference As Integer) As Task(Of PerformResult)
            Return PerformCommandAsync(If(item?.CommandText, ""), "", source, sourceReference)
        End Function

    End Class

    ''' <summary>Runs a command text (or a media item's command text) line by line through its processor's handlers, on the calling thread.</summary>
    Public Class PlayoutCommandEngine

        Public ReadOnly Property Processor As ProcessorBase

        Public Sub New(processor As ProcessorBase)
            _Processor = processor
        End Sub

        Public Function PerformCommand(commandText As String, commandCaption As String, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer) As PerformResult
            Return New Executioner(Processor).PerformCommandText(commandText)
        End Function

        Public Function PerformMediaItemCommand(item As MyriadMediaEngineCore6.MediaItem, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer) As PerformResult
            Return PerformCommand(If(item?.CommandText, ""), "", source, sourceReference)
        End Function

    End Class

End Namespace
