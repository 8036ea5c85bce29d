' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the further hub contract members that part 005's media pieces (ConnectionSr)
' implement, with the signatures they implement them with. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.IlmClient
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6.Media.MassChange
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IMediaSr
        Function RequestPoolLatestTracksByDatePaged(startDate As Date?, page As Integer?, count As Integer?) As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.PromoOnly.TrackDay)))
        Function RequestPoolQuickSearch(query As String, params As MyriadDatabaseCore6.MyriadMedia.PoolSearchParams) As Task(Of ObjectResult(Of MyriadDatabaseCore6.PromoOnly.QuickSearchResponse))
        Function RequestPoolPreviewUrl(titleId As Long) As Task(Of StringResult)
        Function BackgroundUploadArtistGroups() As BooleanResult
        Function ReadMediaItemHasFutureMoves(mediaId As Integer) As BooleanResult
        Function ReadMediaImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As ObjectResult(Of Byte())
        Function ReadMediaImageWithParams(params As IMediaSr.ReadMediaImageParams) As ObjectResult(Of Byte())
        Function ReadMediaImages(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As ObjectResult(Of List(Of Byte()))
        Function ReadMediaImageInfo(mediaId As Integer, imageNumber As Integer) As ObjectResult(Of MediaImage)
        Function ReadMediaImagesInfo(mediaId As Integer, firstOnly As Boolean) As ObjectResult(Of List(Of MediaImage))
        Function ImportPoolTrackByTask(trackId As Long, mediaId As Integer, params As MyriadMedia.ImportMediaFileParams, callbackId As Integer) As Task(Of GuidResult)
        Function RequestIlmUserInfo() As Task(Of ObjectResult(Of IlmClient.UserInfo))
        Function RequestIlmTrackInfo(ilmId As IlmClient.IlmTrackIdentifier) As Task(Of ObjectResult(Of IlmClient.AssetsResultDto))
        Function ReplaceMediaItemAudioFromStaging(mediaId As Integer, filename As String) As Task(Of ObjectResult(Of MediaItem))
        Function ReplaceMediaItemAudioFromStagingByTask(mediaId As Integer, filename As String, callbackId As Integer) As Task(Of GuidResult)
        Function ReadOrInsertItemTitle(itemTitle As String) As Task(Of IntegerResult)
        Function ReadAllItemTitles(isInUse As MyriadMedia.MediaFieldInUseEnum) As Task(Of ObjectResult(Of List(Of MyriadMediaEngineCore6.ItemTitleInfo)))
        Function ReadIsItemTitleInUse(itemTitleId As Integer) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr
        Function WriteMediaCustomFieldTypes(fields As List(Of MediaCustomFieldType)) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IDatabaseSr
        Function MassChangeMediaByTask(attributesStationId As Integer, params As MassChangeMediaParams, callbackId As Integer) As Task(Of GuidResult)
        Function ReadMassChangeMediaDisplayInfo(attributesStationId As Integer) As Task(Of ObjectResult(Of MassChangeMediaDisplayInfo))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IFavouritesSr
        Function DeleteFavouritesSet(ByVal setType As DbCoreShared.FavouritesTypeEnum, ByVal title As String) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IIlmSr
        Function RequestIlmTrackSearch(query As String, params As SearchCommercialParameters) As Task(Of ObjectResult(Of List(Of AssetsResultDto)))
        Function ImportIlmTrackByTask(ilmId As IlmTrackIdentifier, mediaId As Integer, params As ImportMediaFileParams, callbackId As Integer) As Task(Of GuidResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IVoiceTracksSr
        Function ReadAvailableAiSystemPromptsFromMpd(cultureCode As String ) As Task(Of ObjectResult(Of List(Of MPDSystemPrompt)))
    End Interface

End Namespace

