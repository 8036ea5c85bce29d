' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: the
' hardware manager (HardCore line inputs and outputs), its line assignments, favourites and the
' quick-play helpers that part 001 (the playout engine daemon) uses. No hardware server runs here:
' starting succeeds with no device connected, lines keep the state they are set to, and favourites
' hold no sets until one is written.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6

    Public Enum HardwareLineStateEnum
        Off = 0
        [On] = 1
        Active = 2
        okay = 3
    End Enum

    Partial Public Class FavouritesModel
        Public Property AppCallback As IAppCallback
        Public Property CurrentUser As MyriadUser
        Public Property HardwareManager As Hardware.HardwareManager
        Public Property MediaEngine As MediaEngine
        Public Property SplitManagerConnection As Splits.ISplitManager
        Public Property StationId As Integer

        ''' <summary>Finds the user's personal sets and the station's shared sets (the set files in their folders).</summary>
        Public Function LoadAllSetsAsync(silentMode As Boolean) As Task(Of Boolean)
            SetSetFolders()
            Return Task.FromResult(True)
        End Function
    End Class

    ''' <summary>The shared playout helpers: debug set-up and quick play/cue of an item on a free player.</summary>
    Public NotInheritable Class PlayoutCoreShared

        Public Shared Property DebugConfig As DebugConfig

        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub

        Private Shared Function FindFreePlayer(params As QuickPlayParams) As MediaPlayerBase
            If params?.MediaEngine Is Nothing OrElse params.Item Is Nothing Then Return Nothing
            Return params.MediaEngine.MediaPlayers.Players.Values.FirstOrDefault(Function(p) Not p.State.HasContent)
        End Function

        ''' <summary>Loads the item into the first empty player and plays it; Nothing when no player is free.</summary>
        Public Shared Async Function QuickPlayMediaItemAsync(params As QuickPlayParams, silentMode As Boolean) As Task(Of MediaPlayerBase)
            Dim player = FindFreePlayer(params)
            If player Is Nothing Then Return Nothing
            player.State.MediaItem = params.Item
            player.State.Status = MediaPlayerState.StatusEnum.Cued
            Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
            Return player
        End Function

        ''' <summary>Loads the item into the first empty player, cued; the engine used, or Nothing when no player is free.</summary>
        Public Shared Function QuickCueMediaItemAsync(params As QuickPlayParams, silentMode As Boolean) As Task(Of MediaEngine)
            Dim player = FindFreePlayer(params)
            If player Is Nothing Then Return Task.FromResult(Of MediaEngine)(Nothing)
            player.State.MediaItem = params.Item
            player.State.Status = MediaPlayerState.StatusEnum.Cued
            Return Task.FromResult(params.MediaEngine)
        End Function

    End Class

    ''' <summary>The scripting engine's object types, read from a cache file (one name a line).</summary>
    Public NotInheritable Class ScriptingHelper2

        Public Shared ReadOnly Property ScriptObjectTypes As New List(Of String)

        Public Shared Sub CacheScriptObjectTypes(fileName As String)
            ScriptObjectTypes.Clear()
            Try
                If IO.File.Exists(fileName) Then ScriptObjectTypes.AddRange(IO.File.ReadAllLines(fileName).Where(Function(l) l.Trim > ""))
            Catch ex As Exception
                ReportError($"reading the script object types from {fileName}", ex, True)
            End Try
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Hardware

    ''' <summary>What a recorder line does.</summary>
    Public Class RecorderControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            None = 0
            RecordClear = 1
            RecordPause = 2
            RecordResume = 3
            RecordAbandon = 4
            RecordComplete = 5
        End Enum
        Public Property Action As ActionEnum
    End Class

    ''' <summary>What a media view line does.</summary>
    Public Class MediaViewControl
        Inherits LineAssignmentBase
        Public Property Action As Integer
    End Class

    ''' <summary>What a line assigned to one media item does.</summary>
    Public Class MediaItemControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            None = 0
            Play = 1
            Pause = 2
            PlayPause = 3
            ReCue = 4
            Close = 5
            SkipForwards5 = 6
            SkipBackwards5 = 7
            PreviewDisable = 8
            PreviewToggle = 9
        End Enum
        Public Property Action As ActionEnum
        Public Property MediaId As Integer
        Public ReadOnly Property IsValid As Boolean
            Get
                Return MediaId > 0
            End Get
        End Property
    End Class

    ''' <summary>What a line assigned to a player does.</summary>
    Public Class PlayerControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            None = 0
            PlayOrLoopComplete = 1
            PlayPauseOrLoopComplete = 2
            Pause = 3
            ReCue = 4
            Close = 5
            SkipForwards5 = 6
            SkipBackwards5 = 7
            PreviewDisable = 8
            PreviewToggle = 9
            ExecuteNow98 = 98
        End Enum
        Public Property Action As ActionEnum
        Public Property PlayerIndex As Integer
    End Class

    ''' <summary>A line that runs a command text when set (and another when cleared).</summary>
    Public Class CommandProcessorControl
        Inherits LineAssignmentBase
        Public Property CommandText As String = ""
        Public Property ClearedCommandText As String = ""
        Public Property UseLegacyCommandFormat As Boolean
    End Class

    ''' <summary>A line with an application-wide action.</summary>
    Public Class OtherControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            None = 0
            PreviewPauseAll = 1
        End Enum
        Public Property Action As ActionEnum
    End Class

    ''' <summary>A line that controls on-air control's remote updates.</summary>
    Public Class OACControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            None = 0
            ActivateRemote = 1
            DisableRemote = 2
            EnableRemote = 3
        End Enum
        Public Property Action As ActionEnum
    End Class

    ''' <summary>Status lines that show the segue editor's and media editor's state.</summary>
    Public Class SegEditorStatus
    End Class

    Public Class MediaEditorStatus
    End Class

    Partial Public Class HardwareManagerBase

        Partial Public Class LineAddress
            Public Sub New()
            End Sub
            Public Sub New(deviceConnectionIndex As Integer, lineIndex As Integer)
                Me.DeviceConnectionIndex = deviceConnectionIndex
                Me.LineIndex = lineIndex
            End Sub
            Public Overrides Function ToString() As String
                Return $"{DeviceConnectionIndex}-{LineIndex}"
            End Function
        End Class

        Partial Public Class LineAssignment
            Public Property State As HardwareLineStateEnum
        End Class

        Public Property LineAssignments As New List(Of LineAssignment)

    End Class

    Partial Public Class HardwareManager

        Private ReadOnly _LineStates As New Dictionary(Of String, HardwareLineStateEnum)

        Public Property MediaEngine As MediaEngine
        Public Property NotificationManager As GaldeLio.MyriadDatabaseCore6.Notifications.NotificationManager
        Public ReadOnly Property IsRunning As Boolean
        Public ReadOnly Property DeviceConnections As New Dictionary(Of Integer, HardwareManagerBase.DeviceConnection)

        ''' <summary>Starts with the profile's devices and line assignments; no hardware server is reached, so no device connects.</summary>
        Public Function StartHardwareManagerAsync(deviceConnections As Dictionary(Of Integer, HardwareManagerBase.DeviceConnection), lineAssignments As List(Of HardwareManagerBase.LineAssignment), clientDescription As String, silentMode As Boolean) As Task(Of Boolean)
            Me.DeviceConnections.Clear()
            If deviceConnections IsNot Nothing Then
                For Each kv In deviceConnections
                    Me.DeviceConnections(kv.Key) = kv.Value
                Next
            End If
            Me.LineAssignments = If(lineAssignments, New List(Of HardwareManagerBase.LineAssignment))
            _IsRunning = True
            Return Task.FromResult(True)
        End Function

        Public Sub StopHardwareManager()
            _IsRunning = False
        End Sub

        Public Sub RemoveAllConnections()
            DeviceConnections.Clear()
        End Sub

        Public Sub SendMetricsStatistics(props As Dictionary(Of String, String))
        End Sub

        ''' <summary>Sets the status lines of the given kind; the state is kept (no device shows it).</summary>
        Public Sub SetHardwareStatusLines(Of T)(index As Integer, state As HardwareLineStateEnum, duration As TimeSpan, reason As String)
            SyncLock _LineStates
                _LineStates($"{GetType(T).Name}:{index}") = state
            End SyncLock
        End Sub

        ''' <summary>A line's state as last set here; Off when never set.</summary>
        Public Function GetHardwareLineStateAsync(address As HardwareManagerBase.LineAddress) As Task(Of HardwareLineStateEnum)
            Dim state As HardwareLineStateEnum
            SyncLock _LineStates
                _LineStates.TryGetValue(address.ToString, state)
            End SyncLock
            Return Task.FromResult(state)
        End Function

        ''' <summary>Sets a line; kept here (no device is driven), and a pulse returns the line to Off after its duration.</summary>
        Public Async Function SetHardwareLineAsync(address As HardwareManagerBase.LineAddress, state As HardwareLineStateEnum, duration As TimeSpan) As Task(Of Boolean)
            SyncLock _LineStates
                _LineStates(address.ToString) = state
            End SyncLock
            If state = HardwareLineStateEnum.On AndAlso duration > TimeSpan.Zero AndAlso duration < TimeSpan.FromMinutes(1) Then
                Await Task.Delay(duration)
                SyncLock _LineStates
                    _LineStates(address.ToString) = HardwareLineStateEnum.Off
                End SyncLock
            End If
            Return True
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR

    Partial Public Class MediaEngineRemote
        Inherits GaldeLio.MyriadMediaEngineCore6.Connections.MediaEngineRemoteClient

        ''' <summary>What the remote engine reported about itself (nothing: no engine is reached here).</summary>
        Public Property RemoteApplicationInformation As GaldeLio.MyriadCoreGrpc6.GetApplicationInformationResult

    End Class

End Namespace
