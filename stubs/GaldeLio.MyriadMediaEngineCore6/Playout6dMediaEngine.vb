' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library, which no registry serves: the
' media engine that part 001 (the playout engine daemon) loads, its players and recorders. No media
' engine or sound device runs here: loading a profile and creating players and recorders succeed
' with none made, what callers set is kept, and no player or recorder event is ever raised.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaEngine

        Public Enum EngineTypeEnum
            Http = 0
            Grpc = 1
        End Enum

        Public Property RemoteEngineType As EngineTypeEnum
        Public Property RemoteEngineAddress As String = ""
        Public Property RemoteMachineName As String = ""
        Public Property ProfileName As String = ""
        Public Property ApplicationGuid As Guid
        Public Property StationId As Integer = -1
        Public Property Reference As Integer
        Public Property Settings As GaldeLio.MyriadMediaEngineCore6.MediaEngineSettings
        Public Property InstanceVersion As MyriadCore6.CoreClasses.ApplicationVersion
        Public Property PlayersType As PlayerTypeEnum

        Public Class NewPlayLogsAvailableEventArgs
            Inherits EventArgs
        End Class

        Public Delegate Sub PlayerActionEventHandler(sender As MediaEngine, player As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)

        Public Event ActionEvent As PlayerActionEventHandler
        Public Event PreviewActionEvent As PlayerActionEventHandler
        Public Event NewPlayLogsAvailableEvent(sender As MediaEngine, e As NewPlayLogsAvailableEventArgs)
        Public Event RecorderActionEvent(sender As MediaEngine, recorderDevice As MediaDeviceBase, e As MediaRecorderAudio.RecorderEventArgs)
        Public Event EngineConnectedEvent(engine As MediaEngine, playerType As PlayerTypeEnum)
        Public Event EngineMediaPlayersConfigurationUpdatedEvent(sender As MediaEngine, e As EventArgs)

        Public Property ResolveMediaLocationAsync As MediaPlayerBase.ResolveMediaLocationDelegateAsync
        Public ReadOnly Property MediaPlayers As New MediaPlayers
        Public ReadOnly Property MediaRecorders As New MediaRecorders
        Public ReadOnly Property PlayLogs As New List(Of PlayLogItem)

        ''' <summary>Reads the engine's settings profile (its defaults here: no settings file is kept).</summary>
        Public Function LoadProfile(appType As MediaEngineSettings.LoadProfileAppTypeEnum, profileName As String, settingsFilenameSuffix As String, numberPlayerDevices As Integer, numberRecorderDevices As Integer, silentMode As Boolean) As Boolean
            Me.ProfileName = profileName
            If Settings Is Nothing Then Settings = New MediaEngineSettings(numberPlayerDevices, numberRecorderDevices)
            Settings.ProfileName = profileName
            Settings.ApplicationType = appType
            Return True
        End Function

        ''' <summary>No sound device or remote engine is reached: no players are made, and that succeeds.</summary>
        Public Function CreatePlayersAsync(playerType As PlayerTypeEnum, silentMode As Boolean) As Task(Of BooleanResult)
            PlayersType = playerType
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function CreateRecorders(silentMode As Boolean) As Boolean
            Return True
        End Function

        Public Function TerminatePlayersAsync() As Task
            MediaPlayers.Players.Clear()
            Return Task.CompletedTask
        End Function

        ''' <summary>Adds a play log made by the program itself (such as a command-type item that ran).</summary>
        Public Sub AddLocalPlayLog(item As PlayLogItem)
            If item Is Nothing Then Return
            SyncLock PlayLogs
                PlayLogs.Add(item)
            End SyncLock
        End Sub

        ''' <summary>The play logs gathered since the last call; cleared when asked.</summary>
        Public Function GetPlayLogs(clear As Boolean) As List(Of PlayLogItem)
            SyncLock PlayLogs
                Dim copy = PlayLogs.ToList
                If clear Then PlayLogs.Clear()
                Return copy
            End SyncLock
        End Function

        ''' <summary>Telemetry has no service to go to here.</summary>
        Public Sub SendMetrics(force As Boolean, props As Dictionary(Of String, String))
        End Sub

        Public Sub SendMetricsStatistics(props As Dictionary(Of String, String))
        End Sub

        ''' <summary>The client of a remote media engine (Nothing while the players are local).</summary>
        Public Property RemoteMediaEngineClient As Connections.MediaEngineRemoteClient

    End Class

    ''' <summary>How a legacy command sets a player's preview mode.</summary>
    Public Enum PlayerPreviewMode
        Unknown = 0
        RequestClear = 1
        RequestYes = 2
        ForceYes = 3
        None = Unknown
        Clear = RequestClear
        Request = RequestYes
        Force = ForceYes
    End Enum

    ''' <summary>The engine's players, by player reference.</summary>
    Public Class MediaPlayers

        Public ReadOnly Property NumberPlayers As Integer
            Get
                Return Players.Count
            End Get
        End Property

        Public ReadOnly Property Players As New Dictionary(Of Integer, MediaPlayerBase)

        Public Function GetPlayerByMediaId(mediaId As Integer, stationId As Integer, status As MediaPlayerState.StatusEnum) As MediaPlayerBase
            Return Players.Values.FirstOrDefault(Function(p) p.MediaId = mediaId)
        End Function

    End Class

    ''' <summary>The engine's recorders, by recorder index.</summary>
    Partial Public Class MediaRecorders
        Public ReadOnly Property Devices As New Dictionary(Of Integer, MediaDeviceBase)
    End Class

    ''' <summary>A player or recorder of the engine.</summary>
    Partial Public Class MediaDeviceBase
        Public Property Reference As Integer
    End Class

    Partial Public Class MediaPlayerState

        Public Enum StatusEnum
            Any = -1
            Empty = 0
            Cued = 1
            Playing = 2
            Paused = 3
            Finished = 4
            [Error] = 9
            Finishing = 5
        End Enum

        Public Property Status As StatusEnum
        Public Property MediaItem As MediaItem
        Public Property PlayedTimeActual As TimeSpan
        Public Property RemainingTimeToExtro As TimeSpan
        ''' <summary>The loop a player is running.</summary>
        Public Property ActiveLoop As MediaLoopTiming

        Public ReadOnly Property IsPlaying As Boolean
            Get
                Return Status = StatusEnum.Playing
            End Get
        End Property

        Public ReadOnly Property HasContent As Boolean
            Get
                Return MediaItem IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property HasActiveLoop As Boolean
            Get
                Return ActiveLoop IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property ActiveLoopHasJumpToEnd As Boolean
            Get
                Return ActiveLoop IsNot Nothing AndAlso ActiveLoop.JumpToEnd
            End Get
        End Property

        Partial Public Class PlayerEventArgs

            Public Enum ActionEnum
                Unknown = 0
                Cued = 1
                Playing = 2
                Paused = 3
                Ended = 4
                Closed = 5
                PositionNotification = 6
            End Enum

            Public Enum ActionSourceEnum
                Unknown = 0
                Internal = 1
                User = 2
                HardwareInput = 3
                Remote = 4
                CommandProcessor = 5
                [System] = 6
                LegacyCommand = 7
                FromUser = User
            End Enum

            Public Property Action As ActionEnum
            Public Property ActionSource As ActionSourceEnum
            Public Property MediaItem As MediaItem
            Public Property LogReference As Integer
            Public Property Handled As Boolean
            Public Property NewValue As Object
            Public Property NewValue2 As Integer

        End Class

    End Class

    ''' <summary>A media player of the engine. Its commands act on its state only.</summary>
    Public Class MediaPlayerBase
        Inherits MediaDeviceBase

        Public Delegate Function ResolveMediaLocationDelegateAsync(sender As MediaPlayerBase, item As MediaItem) As Task

        ''' <summary>Raised when the player acts (plays, pauses, ends ...); no engine drives players here.</summary>
        Public Event ActionEvent(sender As MediaPlayerBase, e As MediaPlayerState.PlayerEventArgs)

        Public Property State As New MediaPlayerState
        Public Property PreviewMode As Boolean
        Public Property LogReference As Integer

        Public ReadOnly Property MediaId As Integer
            Get
                Return If(State.MediaItem?.MediaId, 0)
            End Get
        End Property

        Public Function PlayAsync(source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            If Not State.HasContent Then Return Task.FromResult(False)
            State.Status = MediaPlayerState.StatusEnum.Playing
            Return Task.FromResult(True)
        End Function

        Public Function PauseAsync(source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            If Not State.IsPlaying Then Return Task.FromResult(False)
            State.Status = MediaPlayerState.StatusEnum.Paused
            Return Task.FromResult(True)
        End Function

        Public Function PlayPauseAsync(source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            Return If(State.IsPlaying, PauseAsync(source), PlayAsync(source))
        End Function

        Public Function ReCueAsync(source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            If Not State.HasContent Then Return Task.FromResult(False)
            State.Status = MediaPlayerState.StatusEnum.Cued
            State.PlayedTimeActual = TimeSpan.Zero
            Return Task.FromResult(True)
        End Function

        Public Function CloseAsync(source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            State.MediaItem = Nothing
            State.Status = MediaPlayerState.StatusEnum.Empty
            Return Task.FromResult(True)
        End Function

        Public Function SeekPositionAsync(position As TimeSpan, source As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Boolean)
            If Not State.HasContent Then Return Task.FromResult(False)
            State.PlayedTimeActual = If(position < TimeSpan.Zero, TimeSpan.Zero, position)
            Return Task.FromResult(True)
        End Function

        ''' <summary>Asks for preview mode when the player next finishes (legacy PREVIEWMODE command).</summary>
        Public Property RequestPreviewMode As Boolean

        ''' <summary>Ends the player's loop; False when it runs none.</summary>
        Public Function CompleteActiveLoopAsync(jumpToEnd As Boolean) As Task(Of Boolean)
            Dim hadLoop = State.HasActiveLoop
            State.ActiveLoop = Nothing
            Return Task.FromResult(hadLoop)
        End Function

    End Class

    ''' <summary>An audio recorder of the engine.</summary>
    Partial Public Class MediaRecorderAudio
        Inherits MediaDeviceBase

        Public Enum StatusEnum
            None = -1
            Idle = 0
            Available = 0
            Recording = 1
            Paused = 2
            Suspended = 3
        End Enum

        Public Class RecorderEventArgs
            Inherits EventArgs

            Public Enum ActionEnum
                Unknown = 0
                RecordRequested = 1
                Recorded = 2
                RecordingDiscarded = 3
            End Enum

            Public Enum ActionSourceEnum
                Unknown = 0
                Internal = 1
                User = 2
                HardwareInput = 3
                Remote = 4
                Command = 5
            End Enum

            Public Property Action As ActionEnum
            Public Property ActionSource As ActionSourceEnum
            Public Property MediaItem As MediaItem
            Public Property Handled As Boolean
        End Class

        Public Property Status As StatusEnum
        Public Property RecordedTimeActual As TimeSpan

        ''' <summary>The item being recorded (Nothing when idle).</summary>
        Public Property MediaItem As MediaItem

        Public ReadOnly Property MediaId As Integer
            Get
                Return If(MediaItem?.MediaId, 0)
            End Get
        End Property

        ''' <summary>What a record request carries.</summary>
        Public Class RequestRecordItemParams
            Public Property MediaItem As MediaItem
        End Class

        ''' <summary>Asks for a recording; the native recorder is not here, so none starts.</summary>
        Public Function RequestRecordItem(params As RequestRecordItemParams, source As RecorderEventArgs.ActionSourceEnum) As Boolean
            Return False
        End Function

        Public Function PauseRecording(source As RecorderEventArgs.ActionSourceEnum) As Boolean
            If Status <> StatusEnum.Recording Then Return False
            Status = StatusEnum.Paused
            Return True
        End Function

        Public Function ResumeRecording(source As RecorderEventArgs.ActionSourceEnum) As Boolean
            If Status <> StatusEnum.Paused AndAlso Status <> StatusEnum.Suspended Then Return False
            Status = StatusEnum.Recording
            Return True
        End Function

        Public Function AbandonRecording(source As RecorderEventArgs.ActionSourceEnum) As Boolean
            Status = StatusEnum.Idle
            RecordedTimeActual = TimeSpan.Zero
            MediaItem = Nothing
            Return True
        End Function

        Public Function CloseAndSaveRecording(source As RecorderEventArgs.ActionSourceEnum) As Boolean
            If Status = StatusEnum.Idle Then Return False
            Status = StatusEnum.Idle
            Return True
        End Function

        ''' <summary>Waits for the input level to start recording; only a recorder that has been asked to record can wait.</summary>
        Public Function WaitForLevel(source As RecorderEventArgs.ActionSourceEnum) As Boolean
            Return Status <> StatusEnum.Idle
        End Function

    End Class

    ''' <summary>One played item as the engine logs it.</summary>
    Public Class PlayLogItem

        Public Sub New()
        End Sub

        Public Sub New(item As MediaItem)
            MediaItem = item
        End Sub

        <Flags>
        Public Enum OnAirModeFlags
            None = 0
            Controller = 1
            CodecStudio = 2
            SplitCallFlagMask = 4
        End Enum

        Public Property MediaItem As MediaItem
        Public Property StartDateTimeUtc As Date
        Public Property EndDateTimeUtc As Date
        Public Property LogReference As Integer
        Public Property ContentType As MyriadCore6.MediaContentTypesEnum
        Public Property PlayedDuration As TimeSpan
        Public Property PlayedLocationId As Integer
        Public Property MyriadLoginName As String = ""
        Public Property HardwareState As String
        Public Property StationId As Integer
        Public Property OnAirMode As OnAirModeFlags

    End Class

    Partial Public Class MediaEngineSettings

        Public Property ManualPlayerAssignment As Boolean
        Public Property NumberPlayers As Integer
        Public Property Players As New Dictionary(Of Integer, PlayerSettings)

        Public Class PlayerSettings
        End Class

        Public Sub New()
        End Sub

        Public Sub New(numberPlayers As Integer, numberRecorders As Integer)
            Me.NumberPlayers = numberPlayers
            For i = 1 To numberPlayers
                Players(i) = New PlayerSettings
            Next
        End Sub

        Public Function GetSettingsFilename() As String
            Return IO.Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(ProfileName), "MediaEngineSettings.xml")
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaEngCoreShared

        ''' <summary>Where a play request came from.</summary>
        Public Enum PlayMediaSourceEnum
            Unknown = 0
            User = 1
            HardwareInput = 2
            MediaEngine = 3
            CommandProcessor = 4
            Remote = 5
            StationPlayEvent = 6
        End Enum

    End Class

    ''' <summary>Which players take which item types.</summary>
    Public Class PlayerOrderSettings

        Public Enum ItemTypesEnum
            Auto = 0
            QuickPlay = 1
            Log = 2
            Unknown = -1
        End Enum

    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaItem

        ''' <summary>The command text a command-type media item runs when played.</summary>
        Public Property CommandText As String = ""

        ''' <summary>The item in a few words: its id and title.</summary>
        Public ReadOnly Property Summary As String
            Get
                Return $"{MediaId} {ItemTitle}".Trim
            End Get
        End Property

    End Class

End Namespace
