' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the hub contract members that part 005's media, favourites, importer-group
' and AI voice-track pieces (ConnectionSr) implement, with the signatures they implement them with.
' Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadDatabaseCore6.PromoOnly
Imports GaldeLio.MyriadDatabaseCore6.AiVoiceLinks
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6.StationSettings
Imports GaldeLio.MyriadDatabaseCore6.Media.IMedia

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr
        Function GetAutoImporterGroupStatus(groupReference As Integer) As Task(Of ObjectResult(Of AutoImporterApplicationStatus.AutoImporterGroupStatus))
        Function StartImporterGroup(groupReference As Integer) As Task(Of BooleanResult)
        Function RenameItemTitle(info As ItemTitleInfo) As Task(Of BooleanResult)
        Function DeleteItemTitle(itemTitleId As Integer) As Task(Of BooleanResult)
        Function DeleteAllUnusedItemTitles() As Task(Of IntegerResult)
        Function MergeItemTitles(itemTitleIds As List(Of ItemTitleInfo), destinationItemTitleInfo As ItemTitleInfo) As Task(Of IntegerResult)
        Function TitleCaseItemTitles(itemTitleIds As List(Of Integer)) As Task(Of IntegerResult)
        Function ReadMediaItemsModifiedByRange(startMediaId As Integer, endMediaId As Integer) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult)))
        Function ReadMediaItemsModified(mediaIds As List(Of Integer)) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult)))
        Function CopyMediaItem(sourceMediaId As Integer, destMediaId As Integer, callerReference As Double) As Task(Of BooleanResult)
        Function MoveMediaItem(sourceMediaId As Integer, destMediaId As Integer, callerReference As Double) As Task(Of BooleanResult)
        Function DeleteMediaItem(mediaId As Integer, flags As MyriadMedia.WriteMediaItemFlags, callerReference As Double) As Task(Of BooleanResult)
        Function DeleteMediaItemWithParams(mediaId As Integer, params As Media.DeleteItemParams, callerReference As Double) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IDatabaseSr
        Function ReadMediaItemsRange(firstMediaId As Integer, lastMediaId As Integer, populateMissingSequences As Boolean, additionalInfo As MediaItemAdditionalInfoEnum) As Task(Of ObjectResult(Of MediaItems))
        Function ReadMediaItemsRangeWithExtraInfo(firstMediaId As Integer, lastMediaId As Integer, populateMissingSequences As Boolean, stationId As Integer, additionalInfo As MediaItemAdditionalInfoEnum, extraInfo As MediaItemExtraInfoEnum) As Task(Of ObjectResult(Of MediaItems))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IFavouritesSr
        Function WriteFavouritesSetItem(setType As FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult)
        Function AddFavouritesSet(setType As DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of BooleanResult)
        Function RenameFavouritesSet(setType As DbCoreShared.FavouritesTypeEnum, title As String, newTitle As String) As Task(Of BooleanResult)
        Function ReadFavouritesSetsList(setsType As FavouritesTypeEnum) As Task(Of ObjectResult(Of FavouritesSetList))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IImporterGroupsSr
        Function ReadImporterGroup(groupReference As Integer) As Task(Of ObjectResult(Of ImporterGroup))
        Function ReadImporterGroups(locationId As Integer?) As Task(Of ObjectResult(Of List(Of ImporterGroup)))
        Function ReadImporterGroupInfos(locationId As Integer?) As Threading.Tasks.Task(Of ObjectResult(Of List(Of ImporterGroupInfo)))
        Function WriteImporterGroup(group As ImporterGroup) As Threading.Tasks.Task(Of IntegerResult)
        Function WriteImporterGroupWithParams(group As ImporterGroup, params As WriteImporterGroupParams) As Task(Of IntegerResult)
        Function ClearImporterGroupDownloadedAudioList(groupReference As Object) As Task(Of BooleanResult)
        Function DeleteImporterGroup(groupReference As Integer) As Task(Of BooleanResult)
        Function GetAutoImporterStatus(groupReference As Integer) As Task(Of ObjectResult(Of ImporterGroups.AutoImporterApplicationStatus))
        Function GetNewImporterGroup() As Task(Of ObjectResult(Of ImporterGroups.ImporterGroup))
        Function StopImporterGroup(groupReference As Integer) As Task(Of BooleanResult)
        Function CheckImporterGroupNow(groupReference As Integer) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface ILogSr
        Function SetLogItemChainTypeAsync(stationId As Integer, itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IMediaSr
        Inherits IIlmSr

        ''' <summary>Which image of an item to read, and at what size.</summary>
        Class ReadMediaImageParams
            Public Property MediaId As Integer
            Public Property ImageType As MediaImage.ImageTypeEnum
            Public Property ImageNumber As Integer
            Public Property MaxWidth As Integer
            Public Property MaxHeight As Integer
        End Class

        Enum LogAdvertBreaksInformationEnum
            Breaks = 0
            Adverts = 1
        End Enum

        Function RemoveMediaItemContent(mediaId As Integer) As Task(Of BooleanResult)
        Function CopyMediaItemAttributes(mediaItem As Global.GaldeLio.MyriadMediaEngineCore6.MediaItem, selectedAttributes As List(Of AttributeTypeInfo.AttributesTypeEnum), sourceStationId As Integer, destStationIds As List(Of Integer)) As Task(Of MediaItemAttributeCopier.CopyResult)
        Function ReadMediaCustomFieldTypes() As Task(Of ObjectResult(Of List(Of MediaCustomFieldType)))
        Function ReadItemsByItemTitle(itemTitleId As Integer) As Task(Of ObjectResult(Of MediaItems))
        Function ReadOrInsertArtist(artistName As String) As Task(Of IntegerResult)
        Function ReadAllArtists(isInUse As MediaFieldInUseEnum) As Task(Of ObjectResult(Of List(Of ArtistInfo)))
        Function ReadIsArtistInUse(artistId As Integer) As Task(Of BooleanResult)
        Function RenameArtist(info As ArtistInfo) As Task(Of BooleanResult)
        Function DeleteArtist(artistId As Integer, artistName As String) As Task(Of BooleanResult)
        Function DeleteAllUnusedArtists() As Task(Of IntegerResult)
        Function MergeArtists(artistIds As List(Of ArtistInfo), destinationArtistInfo As ArtistInfo) As Task(Of IntegerResult)
        Function TitleCaseArtists(artistIds As List(Of Integer)) As Task(Of IntegerResult)
        Function ReadItemsByArtist(artistId As Integer) As Task(Of ObjectResult(Of MediaItems))
        Function GetMediaItemSuggestedUniqueExternalReferenceAsync(item As MediaItem) As Task(Of StringResult)
        Function RemoveMediaImageAsync(mediaId As Integer, imageNumber As Integer) As Task(Of BooleanResult)
        Function ReadMediaItemsModifiedSince(modifiedSinceUtc As Date?) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult)))
        Function ReadMediaItemsModifiedSinceByRange(modifiedSinceUtc As Date?, startMediaId As Integer?, endMediaId As Integer?) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult)))
        Function SearchMediaAsync(params As SearchMediaParams) As Task(Of ObjectResult(Of SearchMediaResults))
        Function FindFirstAvailableMediaIdByItemType(itemType As MyriadItemTypes, isSweeper As Boolean, useReservationSystem As Boolean) As Task(Of IntegerResult)
        Function WriteMediaItem(mediaItem As MediaItem, additionalInfo As MediaItemAdditionalInfoEnum, flags As MyriadMedia.WriteMediaItemFlags) As Task(Of BooleanResult)
        Function MassCopyMediaItemAttributes(mediaIds As List(Of Integer), selectedAttributes As List(Of AttributeTypeInfo.AttributesTypeEnum), sourceStationId As Integer, destStationIds As List(Of Integer)) As Task(Of MediaItemAttributeCopier.CopyResult)
        Function EmptyRecycleBin() As Task(Of BooleanResult)
        Function RequestPoolTrackInfo(poolTrackId As Integer) As Task(Of ObjectResult(Of TrackListingBase))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IVoiceTracksSr
        Function GetAvailableVoiceModels(stationId As Integer, settings As AiVoiceLinkSettingsClass, forceRefresh As Boolean) As Task(Of ObjectResult(Of List(Of VoiceModel)))
        Function ReadMediaRanges() As Task(Of ObjectResult(Of List(Of MediaRange)))
        Function WriteMediaRanges(ranges As List(Of MediaRange)) As Task(Of BooleanResult)
        Function ReadAiVoiceTemplates(Optional stationId As Integer = -1) As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.AiVoiceLinkTemplateInformation)))
        Function ReadExternalAiVoiceLinkTags(provider As ExternalAiVoiceLinkProviderEnum) As Task(Of ObjectResult(Of Dictionary(Of String, String)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IIlmSr
    End Interface

End Namespace
