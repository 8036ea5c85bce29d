' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' client the remote edit server (part 005) uses to reach a Myriad Playout's manager hub, and the
' queue (QAE) and split data it reports. No playout is reached from here: the client never
' connects and raises none of its events.
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class QaeBase
        Class QaeItemPositionUpdate
        End Class
    End Class

    Partial Public Class QaeItems
    End Class

    Partial Public Class QaeState
    End Class

    Partial Public Class SplitBreakNotificationEventArgs
        Inherits EventArgs
    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Partial Public Class PlayoutManagerClient
        Inherits RemoteClientConnectionBase

        Public Event ConnectionStateException(sender As PlayoutManagerClient, e As RemoteClientConnectionBase.ConnectionStateExceptionEventArgs)
        Public Event ConnectionStateChanged(sender As PlayoutManagerClient, e As RemoteClientConnectionBase.StateChangeEventArgs)
        Public Event QaeEvent(sender As PlayoutManagerClient, params As IPlayoutManagerCallback.QaeCallbackParams)
        Public Event QaeItemPositionUpdateEvent(sender As PlayoutManagerClient, itemReference As Integer, newPosition As QaeBase.QaeItemPositionUpdate)
        Public Event QaeItemsUpdated(sender As PlayoutManagerClient, items As QaeItems)
        Public Event QaeStateUpdated(state As QaeState)
        Public Event LogItemChangedEvent(sender As Object, reference As Integer, changeType As ILog.ItemChangeTypeEnum, jsonValue As String)
        Public Event SmartInformationReceived(sender As PlayoutManagerClient, info As SmartInfoItem)
        Public Event SmartInformationTrafficReceived(sender As PlayoutManagerClient, info As Traffic.TrafficReport)
        Public Event SmartInformationWeatherReceived(sender As PlayoutManagerClient, info As Weather.WeatherReport)
        Public Event MediaPlayersConfigurationUpdatedEvent(sender As PlayoutManagerClient, updatedStationId As Integer)
        Public Event CurrentUserChangedEvent(sender As PlayoutManagerClient, user As MyriadUser)
        Public Event ActiveStationChanged(sender As PlayoutManagerClient, station As StationInfo, previousStationInfo As StationInfo)
        Public Event OnAirStatusChangedEvent(sender As PlayoutManagerClient, newStatus As OnAirControl.StatusEnum?)
        Public Event SplitPlayerBreakNotificationReceived(sender As PlayoutManagerClient, e As SplitBreakNotificationEventArgs)

        ''' <summary>The playout's media engine, once connected (never here).</summary>
        Public ReadOnly Property MediaEngineRemote As MediaEngineRemote

    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR

    ''' <summary>A media engine reached over the network; its player events are raised by no one here.</summary>
    Partial Public Class MediaEngineRemote
        Public Event MediaPlayerActionNotificationEvent(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs)
        Public Event MediaPlayerPreviewActionNotificationEvent(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs)
        Public Event MediaPlayerItemCuedEvent(playerReference As Integer, e As ItemCuedEventArgs)
        Public Event MediaPlayerMediaItemChangedEvent(playerReference As Integer, changedMediaItem As MyriadMediaEngineCore6.MediaItem)
        Public Event MediaPlayerPositionLevelsChangedEvent(playerReference As Integer, e As PositionLevelChangedEventArgs)
        Public Event MediaPlayerCurrentVolumeChangedEvent(playerReference As Integer, newVolume As Single)
        Public Event MediaPlayerDefaultVolumeChangedEvent(playerReference As Integer, newVolume As Single)
    End Class

End Namespace
