' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the further hub contract members that part 005's media pieces (ConnectionSr)
' implement, with the signatures they implement them with. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DateTimeExt
Imports GaldeLio.Common6.Extensions6
Imports GaldeLio.Common6.LogEngine
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.Remote
Imports GaldeLio.Common6.Utilities
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.ObjectTypes
Imports GaldeLio.IlmClient
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Categorisation.NewsManagement
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.MediaEngine.Services
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadCore6.Debug
Imports GaldeLio.MyriadCore6.FileServers
Imports GaldeLio.MyriadCore6.MyriadCoreServer
Imports GaldeLio.MyriadCore6.MyriadMediaItemsCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Bookings
Imports GaldeLio.MyriadDatabaseCore6.DSP
Imports GaldeLio.MyriadDatabaseCore6.Locations
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.Presets
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Credentials
Imports GaldeLio.MyriadDatabaseCore6.PlayHistory
Imports GaldeLio.MyriadCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadDatabaseCore6.MyriadLog
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.Stories.Segments
Imports GaldeLio.MyriadDatabaseCore6.News.Themes
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Security
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadDatabaseCore6.Songfacts
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Utilities
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct
Imports GaldeLio.MyriadMediaEngineCore6.FileSources
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared
Imports GaldeLio.MyriadMediaEngineCore6.RES
Imports GaldeLio.MyriadMediaEngineCore6.Streams
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.GeneralModels
Imports GaldeLio.MyriadNewsDatabaseCore6.Narrations
Imports GaldeLio.MyriadNewsDatabaseCore6.ObjectTypes
Imports GaldeLio.MyriadNewsDatabaseCore6.Objects
Imports GaldeLio.MyriadNewsDatabaseCore6.Project
Imports GaldeLio.MyriadNewsDatabaseCore6.Search
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources
Imports GaldeLio.MyriadNewsDatabaseCore6.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.Story
Imports GaldeLio.MyriadNewsDatabaseCore6.Templates
Imports GaldeLio.MyriadNewsDatabaseCore6.User
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Classes.BreakInsertion
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Database
Imports GaldeLio.MyriadPlayoutCore6.News6.Connection
Imports GaldeLio.MyriadPlayoutCore6.NewsChange
Imports GaldeLio.MyriadPlayoutCore6.Playout
Imports GaldeLio.MyriadPlayoutCore6.Plugging
Imports GaldeLio.MyriadPlayoutCore6.RemoteClient6
Imports GaldeLio.MyriadPlayoutCore6.TextToSpeech
Imports GaldeLio.MyriadPublicData.Core
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadDelivery
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks.TaskJobBase
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.PlayoutEngine
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.AspNet.SignalR.Hubs
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Security
Imports System.Security.Permissions
Imports System.Threading.Tasks
Imports System.Web.Http
Imports GaldeLio.MyriadDatabaseCore6.Packets
Imports GaldeLio.MyriadDatabaseCore6.FutureMoves
Imports GaldeLio.MyriadDatabaseCore6.Adverts
Imports GaldeLio.MyriadDatabaseCore6.Reports.Adverts
Imports GaldeLio.MyriadDatabaseCore6.Reports.Media
Imports GaldeLio.MyriadDatabaseCore6.MediaImportWizard
Imports GaldeLio.MyriadDatabaseCore6.PromoOnly
Imports GaldeLio.MyriadDatabaseCore6.AiVoiceLinks
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadDatabaseCore6.Media.MassChange
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6.StationSettings
Imports GaldeLio.MyriadDatabaseCore6.Media.IMedia
Imports GaldeLio.MyriadPublicData.Core.Artists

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

