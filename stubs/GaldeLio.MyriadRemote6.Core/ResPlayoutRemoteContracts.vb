' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the hub contract members that part 005's remote playout pieces (ConnectionSr's
' PlayoutRemote pieces) implement, with the signatures they implement them with. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface ICredentialsSr
        Function GetCurrentUser() As ObjectResult(Of MyriadDatabaseCore6.MyriadUser)
        Function FavouritesPlaySplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
        Function FavouritesCueSplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface IStationSr
        Function StationSelect(stationId As Integer) As BooleanResult
        Function StationSelectBySplitExternalReference(externalReference As String) As BooleanResult
        Function StationGetSelectedInformation() As ObjectResult(Of StationInfo)
        Function StationGetSelectedSettings() As ObjectResult(Of StationSettings)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr
        Function SplitPlayerStartEvents() As Task(Of BooleanResult)
        Function ReadOnAirControllerInformation() As ObjectResult(Of OnAirControllerInformation)
        Function LogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As Task(Of ObjectResult(Of LogItems))
        Function LogSetItemChainType(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult)
        Function LogDeleteLogItem(reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of BooleanResult)
        Function LogRestoreLogItem(reference As Integer) As Task(Of BooleanResult)
        Function SeekActualPositionAsync(playerReference As Integer, newPosition As TimeSpan, actionSource As MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Common6.BooleanResult)
        Function SeekActualPercentAsync(playerReference As Integer, seekPercentage As Double, actionSource As MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Common6.BooleanResult)
        Function SeekPositionAsync(playerReference As Integer, newPosition As TimeSpan, actionSource As MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Common6.BooleanResult)
        Function SplitsPerformSplitGroupAction(e As SplitGroupActionEventArgs) As Task(Of BooleanResult)
        Function SplitsPerformSplitBreakAction(e As SplitBreakActionEventArgs) As Task(Of BooleanResult)
        Function SplitsSetSplitStatus(e As SplitStatus) As Task(Of BooleanResult)
        Function ReadSplitGroupInformation() As Task(Of GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.ReadSplitGroupInformationResult)
        Function ReadCurrentSplitPlayerBreaks() As Task(Of ObjectResult(Of List(Of AdvertBreak)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IDatabaseSr
        Function DatabaseGetDescription() As ObjectResult(Of DatabaseDescription)
        Function DatabaseGetSettings() As ObjectResult(Of DatabaseSettings)
        Function MediaReadImage(mediaId As Integer, imageType As MyriadMediaEngineCore6.MediaImage.ImageTypeEnum) As ObjectResult(Of Byte())
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IFavouritesSr
        Function FavouritesReadSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet))
        Function FavouritesPlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)
        Function FavouritesCueItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)
        Function FavouritesSetItem(setType As DbCoreShared.FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface ISessionSr
        Function MuteAllPlayersAsync(fadeDuration As TimeSpan) As Task(Of BooleanResult)
        Function UnMuteAllPlayersAsync(fadeDuration As TimeSpan) As Task(Of BooleanResult)
        Function MuteAsync(playerReference As Integer, fadeDuration As TimeSpan) As Task(Of BooleanResult)
        Function UnMuteAsync(playerReference As Integer, fadeDuration As TimeSpan) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IVoiceTracksSr
        Function ReadMultiStationVtEnabledSplitStations(externalReference As String) As Task(Of ObjectResult(Of List(Of StationInfo)))
        Function AutoPlaceAiVoiceLink(stationId As Integer, logItem As LogItem, item As AiVoiceLinkItem, relatedItems As List(Of LogItem)) As Task(Of Core.IVoiceTracksSr.AutoPlaceAiVoiceLinkResult)
    End Interface

End Namespace

