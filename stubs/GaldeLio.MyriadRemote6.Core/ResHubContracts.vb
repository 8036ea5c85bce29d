' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' remote edit server's hub contracts as part 005 uses them -- the calls the server makes on its
' clients (ICallbackSr), the connection contract's feature flags, the server's logging levels,
' the kinds of client, and the temporary-file cache entry. Plain data and declarations.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadCore6.Connections

Namespace GaldeLio.MyriadRemote6.Core

    ''' <summary>What the server calls on a connected client (SignalR client proxy).</summary>
    Partial Public Interface ICallbackSr
        Sub Poke(message As String)
        Sub DeathIsComing(message As String)
        Sub LogChangeNotification(reference As Integer, notificationReference As Integer)
        Sub TaskAdded(task As MyriadTaskBase, callbackId As Integer)
        Sub TaskRemoved(taskGuid As Guid, callbackId As Integer)
        Sub TaskStatusChanged(taskGuid As Guid, callbackId As Integer, status As MyriadTaskBase.TaskStatusEnum, taskResult As Object)
        Sub ProgressRequestDisplay(callbackId As Integer, progress As ProgressClass)
        Sub ProgressReleaseDisplay(callbackId As Integer)
        Sub ProgressCurrentActionCaptionChanged(callbackId As Integer, caption As String)
        Sub ProgressAddActionItem(callbackId As Integer, action As ProgressItem)
        Sub ProgressActionItemProgress(callbackId As Integer, sequenceIndex As Integer, value As Double)
        Sub ProgressActionItemEvent(callbackId As Integer, action As ProgressItem, e As ComponentModel.PropertyChangedEventArgs)
        Sub PlayoutRemoteConnectionStateChanged(e As RemoteClientConnectionBase.StateChangeEventArgs)
        Sub PlayoutRemoteQaeEventCallback(params As IPlayoutManagerCallback.QaeCallbackParams)
        Sub PlayoutRemoteQaeItemPositionUpdate(itemReference As Integer, newPosition As QaeBase.QaeItemPositionUpdate)
        Sub PlayoutRemoteQaeItemsUpdate(items As QaeItems)
        Sub PlayoutRemoteQaeStateUpdate(state As QaeState)
        Sub PlayoutRemoteLogItemChanged(reference As Integer, changeType As ILog.ItemChangeTypeEnum, jsonValue As String)
        Sub PlayoutRemoteMediaPlayerAction(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs)
        Sub PlayoutRemoteMediaPlayerPreviewAction(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs)
        Sub PlayoutRemoteMediaPlayerItemCued(playerReference As Integer, e As ItemCuedEventArgs)
        Sub PlayoutRemoteMediaPlayerMediaItemChanged(playerReference As Integer, changedMediaItem As MyriadMediaEngineCore6.MediaItem)
        Sub PlayoutRemoteMediaPlayerPositionLevelsChanged(playerReference As Integer, e As PositionLevelChangedEventArgs)
        Sub PlayoutRemoteMediaPlayerCurrentVolumeChanged(playerReference As Integer, newVolume As Single)
        Sub PlayoutRemoteMediaPlayerDefaultVolumeChanged(playerReference As Integer, newVolume As Single)
        Sub PlayoutRemoteSmartInfoCurrentItemUpdate(info As SmartInfoItem)
        Sub PlayoutRemoteSmartInfoTrafficUpdate(info As Traffic.TrafficReport)
        Sub PlayoutRemoteSmartInfoWeatherUpdate(info As Weather.WeatherReport)
        Sub PlayoutRemoteMediaPlayersConfigurationUpdated(stationId As Integer)
        Sub PlayoutRemoteCurrentUserChanged(user As MyriadUser)
        Sub PlayoutRemoteStationOpened(station As StationInfo)
        Sub PlayoutRemoteStationClosed(stationId As Integer)
        Sub PlayoutRemoteOnAirStatusChanged(newStatus As OnAirControl.StatusEnum?)
        Sub PlayoutRemoteSplitPlayerSplitBreakNotification(stationId As Integer, e As SplitBreakNotificationEventArgs)
    End Interface

    Partial Public Interface IConnectionSr

        ''' <summary>The remote edit features a server (or station) has enabled.</summary>
        Class EnabledRESFeaturesInfo
            Public Property LogEditing As Boolean
            Public Property AiVoiceLinks As Boolean
            Public Property AutoImporterAdministration As Boolean
            Public Property IsCloudStation As Boolean
            Public Property MaxUserCount As Integer
            Public Property MediaManagement As Boolean
            Public Property News As Boolean
            Public Property NewsMaxConcurrentUsers As Integer
            Public Property NewsUserMaxSessions As Integer
            Public Property OCPAdministration As Boolean
            Public Property RESAdministration As Boolean
            Public Property ScheduleManagement As Boolean
            Public Property StudioControl As Boolean
            Public Property SystemAdministration As Boolean
            Public Property UserManagement As Boolean
            Public Property StorageType As Integer
        End Class

    End Interface

    Partial Public Class RemoteLogging
        Public Enum LoggingLevelEnum
            Essential = 0
            Alert = 1
            Normal = 2
            Informational = 3
            Info = 4
            Medium = 5
            Information
            Warning
            [Error]
            Low
            Minimal
            Action
            Entry
            Detailed
            Important
            Verbose
            Production
            High
            Minimum
            None
            Off
            Operation
            Remote
            ServerGeneral
            Basic
            [Default]
            Errors
            Extensive
            Full
            Message
            Standard
            Details
            Minor
            Debug
        End Enum
    End Class

    Public Enum ClientSoftwareTypeEnum
        Unknown
        MyriadPlayoutRemote
        MyriadAnywhere
        MyriadAnywhereCloud
        AnywhereCloud
        PlayoutRemotePro
        ClientSoftwareNode
        ClientSoftwareRemote
        ClientSoftwareServerutil
        ClientSoftwareUnknown
    End Enum

    Partial Public Class SessionInformation
        Public Enum ConnectionTypeEnum
            Relay
            Anywhere
            Remote
        End Enum
    End Class

    ''' <summary>A temporary file the server keeps for a client (preview, transport or download).</summary>
    Partial Public Class RESCacheEntry
        Public Enum CacheEntryTypeEnum
            None
            TransportFile
            Exported
        End Enum
        Public Property MediaId As Integer
        Public Property RequestType As CacheEntryTypeEnum
        Public Property RequestGuid As Guid
        Public Property ServerFilename As String = ""
        Public Property EntryLastUsedUtc As Date
        Public Property FileSize As Long
    End Class

End Namespace
