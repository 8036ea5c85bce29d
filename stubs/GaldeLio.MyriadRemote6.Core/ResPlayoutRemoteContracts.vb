' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the hub contract members that part 005's remote playout pieces (ConnectionSr's
' PlayoutRemote pieces) implement, with the signatures they implement them with. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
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

