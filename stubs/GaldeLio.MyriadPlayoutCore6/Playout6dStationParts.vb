' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: what an
' open station of part 001 (the playout engine daemon) is built from: the automation engine (QAE),
' split managers and players, the auto player, outside connections and multi-station settings.
' No media engine, database or remote peer is reached here: starting and connecting succeed with
' nothing running, what callers set is kept, and no event is ever raised.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class QaeState
        Public Property IsRunning As Boolean
        Public Property Mode As DbCoreShared.QaeModeEnum
        ''' <summary>The log position of the item on air (none while nothing plays).</summary>
        Public Property MainItemSequence As LogItemSequence
        Public Property CurrentHourShowReference As Integer
        Public Property CurrentHourShowName As String = ""
        Public Property CurrentHourShowTitle As String = ""
        Public Property CurrentHourShowPresenters As New List(Of Integer)
    End Class

    Public Enum ConnectionStatusEnum
        Disconnected = 0
        Connecting = 1
        Connected = 2
    End Enum

    ''' <summary>A connection of a station to an outside service (encoder, OCP, split peer).</summary>
    Public Interface IMyriadConnection
        ReadOnly Property IsConnected As Boolean
        Function ShutdownAsync() As Task
    End Interface

    ''' <summary>The view of a station a window binds to.</summary>
    Public Class StationInfoViewModel
        Public Property EnablerCodeInfo As GaldeLio.MyriadDatabaseCore6.Stations.StationEnablerCodeInfo
    End Class

    Partial Public Class ActiveStationInfo

        Public Property OnAir As OnAirControl
        Public Property MyriadLog As MyriadLog
        Public Property Qae As QnxtAudioEngine
        Public Property SplitManager As Splits.ISplitManager
        Public Property LocalSplitPlayer As Splits.LocalSplitPlayer
        Public Property AutoPlayerContext As AutoPlayer.AutoPlayerContext
        Public Property ExternalConnections As New List(Of Connections.MyriadConnectionBase)
        Public Property StationInfoViewModel As StationInfoViewModel
        Public ReadOnly Property Encoders As New List(Of Connections.BREncoder1ServiceConnection)
        Public ReadOnly Property Ocps As New List(Of Connections.MyriadConnectionBase)

        ''' <summary>The station's periodic work (nothing runs here).</summary>
        Public Function AppPeriodicTimerTickAsync() As Task
            Return Task.CompletedTask
        End Function

        ''' <summary>Windows of the station load their controls; there are none here.</summary>
        Public Sub WaitForControlsLoaded()
        End Sub

        Public Async Function CloseConnectionsAsync() As Task
            For Each c In ExternalConnections.ToList
                Await c.ShutdownAsync()
            Next
        End Function

        Public Sub Terminate()
            ExternalConnections.Clear()
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    ''' <summary>A station's automation engine. Without a media engine running nothing plays; its state reads not running.</summary>
    Partial Public Class QnxtAudioEngine

        Public Enum QaeGoReasonEnum
            Unknown = 0
            User = 1
            TakeOnAirControl = 2
            Cue = 3
            GoButtonPressed = 4
            Automatic = 5
            ApiRequest = 6
            Manual = 7
        End Enum

        ''' <summary>Telemetry has no service to go to here.</summary>
        Public Sub SendMetrics(force As Boolean, props As Dictionary(Of String, String))
        End Sub

        Public Property StationId As Integer
        Public Property AppCallback As IAppCallback
        Public Property PlayoutSettings As PlayoutSettingsCore
        Public Property SharedSettings As SharedSettings
        Public Property ForceQaeMode As QaeModeEnum
        Public Property SilentMode As Boolean
        Public ReadOnly Property QaeState As New QaeState
        Public Property LastHighlightedLogItemSequence As LogItemSequence
        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property MediaEngine As MediaEngine

        Public Sub New(database As MyriadDatabase, mediaEngine As MediaEngine, splitManager As Splits.ISplitManager, connections As List(Of Connections.MyriadConnectionBase),
                       hardwareManager As Hardware.HardwareManager, commandProcessor As Commands.ProcessorBase)
            _MyriadDatabase = database
            _MediaEngine = mediaEngine
        End Sub

        Public Function ChangeModeAsync(params As GaldeLio.MyriadDatabaseCore6.IQae.ChangeModeParams) As Task(Of Boolean)
            QaeState.Mode = params.NewMode
            QaeState.IsRunning = params.NewMode = DbCoreShared.QaeModeEnum.Auto
            Return Task.FromResult(True)
        End Function

        Public Sub ChangeToStandbyMode(reason As GaldeLio.MyriadDatabaseCore6.IQae.ChangeModeReasonEnum, silentMode As Boolean)
            QaeState.Mode = DbCoreShared.QaeModeEnum.Standby
            QaeState.IsRunning = False
        End Sub

        ''' <summary>Go: plays the next item; there is nothing to play without a media engine, which is a failure.</summary>
        Public Function GoPressedAsync(reason As QaeGoReasonEnum) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        Public Function CancelSmartTransferAsync() As Task(Of Boolean)
            Return Task.FromResult(True)
        End Function

        Public Sub TerminateQae()
            QaeState.IsRunning = False
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Splits

    ''' <summary>Shares a split log between a master station and its split players.</summary>
    Partial Public Interface ISplitManager
        Inherits IMyriadConnection
        Property Settings As StationSettings.SplitSettingsClass
        Property OnAirControl As OnAirControl
        ReadOnly Property ConnectionType As GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections.ConnectionTypeEnum
        ReadOnly Property ConnectionStatus As ConnectionStatusEnum
        Function AddSplit(split As Object) As Boolean
        Sub RemoveAllRemoteSplitMasters()
    End Interface

    ''' <summary>A split manager: keeps its splits; no split peer is reached here, so it never connects.</summary>
    Partial Public Class SplitManager
        Implements ISplitManager

        Public ReadOnly Property ExternalReference As String
        Public ReadOnly Property Splits As New List(Of Object)
        Public Property Settings As StationSettings.SplitSettingsClass Implements ISplitManager.Settings
        Public Property OnAirControl As OnAirControl Implements ISplitManager.OnAirControl

        Public ReadOnly Property ConnectionType As GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections.ConnectionTypeEnum Implements ISplitManager.ConnectionType
        Public ReadOnly Property ConnectionStatus As ConnectionStatusEnum = ConnectionStatusEnum.Disconnected Implements ISplitManager.ConnectionStatus

        ''' <summary>The hub client of a split master on another computer (made by the playout when needed).</summary>
        Public Property RemoteSplitMasterConnection As Connections.SignalR.PlayoutManagerClient

        ''' <summary>Asks for a connection to the split master; none can be reached here.</summary>
        Public Sub RequestConnection(silentMode As Boolean)
        End Sub

        ''' <summary>Tells the split peers which split groups this station offers; there are no peers here.</summary>
        Public Function ReportAvailableSplitGroupsAsync(force As Boolean) As Task
            Return Task.CompletedTask
        End Function

        Public ReadOnly Property IsConnected As Boolean Implements IMyriadConnection.IsConnected
            Get
                Return False
            End Get
        End Property

        Public Sub New(externalReference As String)
            _ExternalReference = externalReference
        End Sub

        ''' <summary>Adds a split; False when there is none or it is already added.</summary>
        Public Function AddSplit(split As Object) As Boolean Implements ISplitManager.AddSplit
            If split Is Nothing OrElse Splits.Contains(split) Then Return False
            Splits.Add(split)
            Return True
        End Function

        Public Sub RemoveAllRemoteSplitMasters() Implements ISplitManager.RemoveAllRemoteSplitMasters
            Splits.RemoveAll(Function(s) TypeOf s Is RemoteSplitMaster)
        End Sub

        ''' <summary>Sends the station's current items to the split peers; there are no peers here.</summary>
        Public Function SendCurrentAndNextLogItemsAsync() As Task Implements ISplitManager.SendCurrentAndNextLogItemsAsync
            Return Task.CompletedTask
        End Function

        Public Function SendCurrentShowInfoAsync() As Task(Of Boolean) Implements ISplitManager.SendCurrentShowInfoAsync
            Return Task.FromResult(False)
        End Function

        Public Function ShutdownAsync() As Task Implements IMyriadConnection.ShutdownAsync
            Splits.Clear()
            Return Task.CompletedTask
        End Function

    End Class

    ''' <summary>The split managers of this program, one per split external reference.</summary>
    Public NotInheritable Class SplitManagers

        Private Shared ReadOnly _Managers As New Dictionary(Of String, SplitManager)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function GetOrCreateManager(database As MyriadDatabase, externalReference As String, stationId As Integer) As ISplitManager
            SyncLock _Managers
                Dim manager As SplitManager = Nothing
                Dim key = If(externalReference, "")
                If Not _Managers.TryGetValue(key, manager) Then
                    manager = New SplitManager(key)
                    _Managers(key) = manager
                End If
                Return manager
            End SyncLock
        End Function

        Public Shared Function GetAllSplitManagers() As List(Of SplitManager)
            SyncLock _Managers
                Return _Managers.Values.ToList
            End SyncLock
        End Function

    End Class

    ''' <summary>A split master on another computer.</summary>
    Public Class RemoteSplitMaster
        Public ReadOnly Property StationId As Integer
        Public ReadOnly Property Settings As StationSettings.SplitSettingsClass
        Public Sub New(database As MyriadDatabase, stationId As Integer, attributesStationId As Integer, settings As StationSettings.SplitSettingsClass)
            _StationId = stationId
            _Settings = settings
        End Sub
    End Class

    ''' <summary>A split player station on this computer. Without a media engine running it starts with nothing to play.</summary>
    Public Class LocalSplitPlayer
        Public ReadOnly Property StationId As Integer
        Public Property OnAir As OnAirControl
        Public ReadOnly Property ExternalConnections As New List(Of Object)

        Public Sub New(database As MyriadDatabase, stationId As Integer, attributesStationId As Integer, mediaEngine As MediaEngine,
                       settings As StationSettings.SplitSettingsClass, splitBreaks As Integer?, splitGroups As Integer?)
            _StationId = stationId
        End Sub

        Public Function StartupAsync(silentMode As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(True))
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.AutoPlayer

    ''' <summary>What an auto player works with.</summary>
    Public Class AutoPlayerContext
        Public Property MyriadDatabase As MyriadDatabase
        Public Property StationId As Integer
        Public Property CmdLineSilent As Boolean
        Public Property DirectoryDatabase As GaldeLio.Directory6.DirectoryDatabase
        Public Property SharedSettings As SharedSettings
        Public Property Settings As AutoPlayerSettings
        Public Property AutoPlayerEngine As AutoPlayerEngine
    End Class

    ''' <summary>An auto player's settings (defaults here: nothing is read from a database).</summary>
    Public Class AutoPlayerSettings
        Public ReadOnly Property Context As AutoPlayerContext
        Public Sub New(context As AutoPlayerContext)
            _Context = context
        End Sub
        Public Function ReadAsync(context As AutoPlayerContext) As Task(Of Boolean)
            Return Task.FromResult(True)
        End Function
    End Class

    ''' <summary>Plays a station's items by itself. No media engine runs here, so it plays nothing.</summary>
    Public Class AutoPlayerEngine
        Implements IDisposable

        Public ReadOnly Property Context As AutoPlayerContext
        Public ReadOnly Property IsRunning As Boolean
        Public Property MediaEngine As MediaEngine

        Public Sub New(context As AutoPlayerContext, settings As MediaEngineSettings)
            _Context = context
        End Sub

        Public Function CreateMediaEngineAsync(resolver As MediaPlayerBase.ResolveMediaLocationDelegateAsync, playerType As MediaEngine.PlayerTypeEnum, settingsSuffix As String) As Task(Of Boolean)
            MediaEngine = New MediaEngine With {.ResolveMediaLocationAsync = resolver}
            Return Task.FromResult(True)
        End Function

        Public Sub Start()
            _IsRunning = True
        End Sub

        Public Function StopAsync() As Task
            _IsRunning = False
            Return Task.CompletedTask
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _IsRunning = False
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.MultiStation

    Public Enum MediaEngineModeEnum
        [Shared] = 0
        Dedicated = 1
    End Enum

    ''' <summary>A station the profile opens, and whether it shares the media engine.</summary>
    Public Class MultiStationSettings
        Public Property StationId As Integer
        Public Property MediaEngineMode As MediaEngineModeEnum
    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections

    ''' <summary>
    ''' The base of a station's outside connections (encoders, OCP services ...). No outside
    ''' service is reached by the base: requests to connect answer False and sends do nothing,
    ''' unless a connection overrides them.
    ''' </summary>
    Public MustInherit Class MyriadConnectionBase
        Implements IMyriadConnection

        Private Shared ReadOnly _Stations As New HashSet(Of Integer)

        Protected _Settings As GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections.SettingsBase
        Protected _OnAirControl As OnAirControl
        Protected ReadOnly _Watcher As New Metrics.ObjectWatcher(Me)
        Private _CurrentUser As MyriadUser

        Public ReadOnly Property StationId As Integer

        Public Property Settings As GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections.SettingsBase
            Get
                Return _Settings
            End Get
            Set(value As GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections.SettingsBase)
                _Settings = value
                DoSettingsChangedWork()
            End Set
        End Property

        Public Property OnAirControl As OnAirControl
            Get
                Return _OnAirControl
            End Get
            Set(value As OnAirControl)
                _OnAirControl = value
            End Set
        End Property

        Public Property CurrentUser As MyriadUser
            Get
                Return _CurrentUser
            End Get
            Set(value As MyriadUser)
                _CurrentUser = value
                DoCurrentUserChangedWorkAsync()
            End Set
        End Property

        Public MustOverride ReadOnly Property ConnectionType As GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections.ConnectionTypeEnum

        Public Overridable ReadOnly Property IsBasicConnection As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property ServerInformation As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>No outside service is reached here, so a connection stays disconnected.</summary>
        Public Overridable ReadOnly Property ConnectionStatus As ConnectionStatusEnum
            Get
                Return ConnectionStatusEnum.Disconnected
            End Get
        End Property

        ''' <summary>The state of an OCP service connection (OCP connections report their own).</summary>
        Public Overridable ReadOnly Property OcpConnectionStatus As Object
            Get
                Return ConnectionStatus
            End Get
        End Property

        Public Overridable Property IsConnected As Boolean Implements IMyriadConnection.IsConnected

        ''' <summary>Whether a connection has been asked for (RequestConnection) and not released.</summary>
        Public Property IsConnectionRequested As Boolean

        ''' <summary>The caption of a connection status problem shown to the user.</summary>
        Public Property ConnectionStatusIssueCaption As String = ""

        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler

        Protected Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        Protected Sub New(stationId As Integer)
            _StationId = stationId
            SyncLock _Connections
                _Connections.Add(Me)
            End SyncLock
        End Sub

        ''' <summary>Notes a station that has outside connections.</summary>
        Public Shared Sub CheckAddStation(stationId As Integer)
            SyncLock _Stations
                _Stations.Add(stationId)
            End SyncLock
        End Sub

        Private Shared ReadOnly _StationCurrentInfo As New Concurrent.ConcurrentDictionary(Of Integer, StationCurrentInformation)
        Private Shared ReadOnly _Connections As New List(Of MyriadConnectionBase)

        ''' <summary>What the station is playing now and its show, as last set (kept per station in this process).</summary>
        Public Shared Function GetStationCurrentInfo(stationId As Integer) As StationCurrentInformation
            Return _StationCurrentInfo.GetOrAdd(stationId, Function(id) New StationCurrentInformation With {.StationId = id})
        End Function

        ''' <summary>Has the station's outside connections send its current items and/or show, except the one given.</summary>
        Public Shared Sub SynchroniseStationCurrentInfo(stationId As Integer, nowPlaying As Boolean, showInformation As Boolean, except As MyriadConnectionBase)
            Dim targets As MyriadConnectionBase()
            SyncLock _Connections
                targets = _Connections.Where(Function(c) c.StationId = stationId AndAlso c IsNot except).ToArray
            End SyncLock
            For Each c In targets
                If nowPlaying Then c.SendCurrentAndNextLogItemsAsync()
                If showInformation Then c.SendCurrentShowInfoAsync()
            Next
        End Sub

        Protected Overridable Sub DoSettingsChangedWork()
        End Sub

        Protected Overridable Sub DoCurrentUserChangedWorkAsync()
        End Sub

        Public Overridable Function RequestConnection(silentMode As Boolean) As Boolean
            Return False
        End Function

        Public Overridable Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task
            Return Task.CompletedTask
        End Function

        Public Overridable Function SendAllInfoAsync() As Task
            Return Task.CompletedTask
        End Function

        Public Overridable Function SendCurrentShowInfoAsync() As Task(Of Boolean) Implements IMyriadConnection.SendCurrentShowInfoAsync
            Return Task.FromResult(False)
        End Function

        Public Overridable Function SendCurrentAndNextLogItemsAsync() As Task Implements IMyriadConnection.SendCurrentAndNextLogItemsAsync
            Return Task.CompletedTask
        End Function

        Public Overridable Function SendSocialMessageAsync(destinations As String, message As String, source As Ocp.SendSocialMessageSourceEnum) As Task(Of Boolean) Implements IMyriadConnection.SendSocialMessageAsync
            Return Task.FromResult(False)
        End Function

        Public Overridable Function ShutdownAsync() As Task Implements IMyriadConnection.ShutdownAsync
            Return ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.ClosingStation)
        End Function

    End Class

    ''' <summary>What a station is playing now (the first item) and next, and its show.</summary>
    Public Class StationCurrentInformation

        ''' <summary>The station's now-playing items.</summary>
        Public Class LogItemList
            Inherits List(Of LogItem)
            Public Sub AddItems(items As IEnumerable(Of LogItem))
                If items IsNot Nothing Then AddRange(items)
            End Sub
        End Class

        Public Property StationId As Integer
        Public Property ShowInformation As New GaldeLio.MyriadCore6.NowPlaying.ShowInformation
        Public ReadOnly Property CurrentOcpLogItems As New LogItemList
        Public ReadOnly Property CurrentOcpLogItemsLock As New Object

        ''' <summary>A copy of the current item, with the ones after it when asked.</summary>
        Public Function GetCurrentOcpLogItems(includeNext As Boolean) As List(Of LogItem)
            SyncLock CurrentOcpLogItemsLock
                Return If(includeNext, CurrentOcpLogItems.ToList, CurrentOcpLogItems.Take(1).ToList)
            End SyncLock
        End Function
    End Class

    ''' <summary>A station's connection to a BR Encoder service (not reachable here: it never connects).</summary>
    Partial Public Class BREncoder1ServiceConnection
        Inherits MyriadConnectionBase

        Public Sub New(stationId As Integer)
            MyBase.New(stationId)
        End Sub

        Public Overrides ReadOnly Property ConnectionType As GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections.ConnectionTypeEnum
            Get
                Return GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections.ConnectionTypeEnum.BREncoder1Service
            End Get
        End Property

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Splits

    ''' <summary>What a split action does.</summary>
    Public MustInherit Class SplitActionEventArgsBase
        Inherits EventArgs

        Public Enum ActionTypeEnum
            None = 0
            Play = 1
            Cue = 2
            Dump = 3
            DumpAll = 4
            PlaySplitBreak = 5
            CueSplitBreak = 6
            DumpSplitBreak = 7
            DumpAllSplitBreaks = 8
            PlayGroup = 9
        End Enum

        Public ReadOnly Property StationId As Integer
        Public ReadOnly Property ActionType As ActionTypeEnum
        Public ReadOnly Property ActionDateUtc As Date

        Protected Sub New(stationId As Integer, actionType As ActionTypeEnum, actionDateUtc As Date)
            _StationId = stationId
            _ActionType = actionType
            _ActionDateUtc = actionDateUtc
        End Sub

    End Class

    ''' <summary>A split group to play, cue or dump.</summary>
    Public Class SplitGroupActionEventArgs
        Inherits SplitActionEventArgsBase

        Public ReadOnly Property GroupId As Integer
        Public ReadOnly Property SubIndex As Integer

        Public Sub New(stationId As Integer, actionType As ActionTypeEnum, groupId As Integer, subIndex As Integer, actionDateUtc As Date)
            MyBase.New(stationId, actionType, actionDateUtc)
            _GroupId = groupId
            _SubIndex = subIndex
        End Sub

    End Class

    Partial Public Interface ISplitManager
        Function PlaySplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean)
        Function CueSplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean)
        Function DumpSplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean)
        Function DumpAllSplitGroupsAsync() As Task(Of Boolean)
        Function PlaySplitBreakAsync(breakDateUtc As Date, index As Integer) As Task(Of Boolean)
        Function CueSplitBreakAsync(breakDateUtc As Date, index As Integer) As Task(Of Boolean)
        Function DumpSplitBreakAsync(breakDateUtc As Date, index As Integer) As Task(Of Boolean)
        Function DumpAllSplitBreaksAsync() As Task(Of Boolean)
    End Interface

    ''' <summary>
    ''' Split actions go to the manager's split players and peers; none is connected here, so no
    ''' action is carried out and each answers False.
    ''' </summary>
    Partial Public Class SplitManager

        Public Function PlaySplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean) Implements ISplitManager.PlaySplitGroupAsync
            Return Task.FromResult(False)
        End Function

        Public Function CueSplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean) Implements ISplitManager.CueSplitGroupAsync
            Return Task.FromResult(False)
        End Function

        Public Function DumpSplitGroupAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean) Implements ISplitManager.DumpSplitGroupAsync
            Return Task.FromResult(False)
        End Function

        Public Function DumpAllSplitGroupsAsync() As Task(Of Boolean) Implements ISplitManager.DumpAllSplitGroupsAsync
            Return Task.FromResult(False)
        End Function

        Public Function PlaySplitBreakAsync(breakDateUtc As Date, index As Integer) As Task(Of Boolean) Implements ISplitManager.PlaySplitBreakAsync
            Return Task.FromResult(False)
        End Function

        Public Function CueSplitBreakAsync(breakDateUtc As Date, index As Integer) As Task(Of Boolean) Implements ISplitManager.CueSplitBreakAsync
            Return Task.FromResult(False)
        End Function

        Public Function DumpSplitBreakAsync(breakDateUtc As Date, index As Integer) As Task(Of Boolean) Implements ISplitManager.DumpSplitBreakAsync
            Return Task.FromResult(False)
        End Function

        Public Function DumpAllSplitBreaksAsync() As Task(Of Boolean) Implements ISplitManager.DumpAllSplitBreaksAsync
            Return Task.FromResult(False)
        End Function

        ''' <summary>The advert break now on; no split log is read here, so none (Date.MinValue).</summary>
        Public Function GetCurrentBreak() As Date
            Return Date.MinValue
        End Function

    End Class

End Namespace
