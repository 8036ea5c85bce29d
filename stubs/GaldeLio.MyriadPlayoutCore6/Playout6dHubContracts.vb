' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (and the media engine hub base it
' carries here), which no registry serves: the playout manager hub's contract (IPlayoutManager, the
' members part 001's hub PlayoutManager implements, with the signatures it implements them with, that
' Res005PlayoutManagerContract.vb does not already declare),
' its client callback (IPlayoutManagerCallback), the QAE, smart-info and media-image proxies, and the
' media engine hub base EngineManagerBase(Of T) the hub inherits. Declarations and plain data.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadRemote6.Core

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR

    ''' <summary>What a media engine hub offers its clients.</summary>
    Public Interface IEngineManager
        Function IsAuthenticated() As Boolean
        Function GetProfileName() As StringResult
        Function GetApplicationVersion() As Task(Of ObjectResult(Of ApplicationVersion))
        Function MediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
        Function MediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
        Function GetMediaEngineEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String)))
    End Interface

    ''' <summary>Reads one of a media item's images.</summary>
    Public Interface IMediaImage
        Function MediaReadImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As ObjectResult(Of Byte())
    End Interface

    ''' <summary>
    ''' The base of a hub that serves a media engine: a hub resolves its caller's engine and players
    ''' (GetMyMediaEngine, GetMyMediaPlayer) and answers the engine calls from them.
    ''' </summary>
    Public MustInherit Class EngineManagerBase(Of T As Class)
        Inherits Microsoft.AspNet.SignalR.Hub(Of T)
        Implements IEngineManager

        Public MustOverride Function IsAuthenticated() As Boolean Implements IEngineManager.IsAuthenticated
        Public MustOverride Function GetProfileName() As StringResult Implements IEngineManager.GetProfileName
        Public MustOverride Function GetApplicationVersion() As Task(Of ObjectResult(Of ApplicationVersion)) Implements IEngineManager.GetApplicationVersion
        Public MustOverride Function MediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult) Implements IEngineManager.MediaEngineStartEvents
        Public MustOverride Function MediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult) Implements IEngineManager.MediaEngineStopEvents
        Public MustOverride Function GetMediaEngineEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String))) Implements IEngineManager.GetMediaEngineEncodersStateAsync

        ''' <summary>The caller's engine type, Nothing without an engine.</summary>
        Public ReadOnly Property PlayersType As MediaEngine.PlayerTypeEnum?
            Get
                Return GetMyMediaEngine()?.PlayersType
            End Get
        End Property

        Public ReadOnly Property RemoteMediaEngineClient As MediaEngineRemoteClient
            Get
                Return GetMyMediaEngine()?.RemoteMediaEngineClient
            End Get
        End Property

        ''' <summary>The debug area a hub method logs under (DMethodEnter, DMethodExit, DebugContext).</summary>
        Protected _DebugMode As DebugMode = DebugMode.SignalR

        Protected ReadOnly Property DebugContext As DebugMode
            Get
                Return _DebugMode
            End Get
        End Property

        Protected ReadOnly Property Resolver As New DebugScopeResolver

        Protected Sub DMethodEnter(<Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
            ___BRDebug.EnterMethod2(_DebugMode, "", method)
        End Sub

        Protected Sub DMethodExit(Optional message As String = "", <Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
            ___BRDebug.ExitMethod2(_DebugMode, message, method)
        End Sub

        Protected Shared Function GetMediaEngineGroupName(stationId As Integer, rapidPositionUpdates As Boolean) As String
            Return SharedFn.GetMediaEngineGroupName(stationId, rapidPositionUpdates)
        End Function

        Protected MustOverride Function GetMyMediaEngine() As MediaEngine
        Protected MustOverride Function GetMyMediaPlayer(playerReference As Integer) As MediaPlayerBase

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    ''' <summary>What a playout's manager hub offers remote clients and other playouts.</summary>
    Partial Public Interface IPlayoutManager
        Inherits MyriadMediaEngineCore6.Connections.SignalR.IEngineManager, MyriadMediaEngineCore6.Connections.SignalR.IMediaImage, IQaeProxy, ISmartInfoProxy

        ''' <summary>The playout's settings as a remote client sees them.</summary>
        Class Settings
            Public Property ProfileName As String
            Public Property Guid As Guid?
            Public Property ForceQaeMode As DbCoreShared.QaeModeEnum
            Public Property OnAirControlSettings As Object
            Public Property MultiStationMode As Boolean
            Public Property MediaEnginePlayersType As MediaEngine.PlayerTypeEnum
            Public Property MediaEngineInstanceGuid As Guid
        End Class

        Class ReadSplitGroupInformationResult
            Inherits BooleanResult
            Public Property GroupRanges As Object
            Public Property Groups As Object
            Public Sub New()
                MyBase.New(True)
            End Sub
            Public Sub New(failMessage As String)
                MyBase.New(False, failMessage)
            End Sub
        End Class

        Class ReadSplitBreakLengthsResult
            Inherits BooleanResult
            Public Property Breaks As List(Of SplitBreak)
            Public Sub New()
                MyBase.New(True)
            End Sub
            Public Sub New(failMessage As String)
                MyBase.New(False, failMessage)
            End Sub
        End Class

        Function StationSelect(stationId As Integer) As BooleanResult
        Function StationSelectBySplitExternalReference(externalReference As String) As BooleanResult
        Function GetSettings() As ObjectResult(Of Settings)
        Function DatabaseGetDescription() As ObjectResult(Of DatabaseDescription)
        Function DatabaseGetSettings() As ObjectResult(Of DatabaseSettings)
        Function StationGetSelectedInformation() As ObjectResult(Of StationInfo)
        Function StationGetSelectedSettings() As ObjectResult(Of StationSettings)
        Function Authenticate(username As String, passwordMd5 As String) As Task(Of BooleanResult)
        Function AuthenticateWithApplicationType(username As String, passwordMd5 As String, appType As ClientApplicationTypeEnum) As Task(Of BooleanResult)
        Function StationGetOpenStations() As Task(Of ObjectResult(Of List(Of StationInfo)))
        Function StationGetSelectedEnablerCodeInfo() As Task(Of ObjectResult(Of StationEnablerCodeInfo))
        Function ChangeStation(stationId As Integer) As Task(Of BooleanResult)
        Function QaeGo() As Task(Of BooleanResult)
        Function QaeChangeMode(mode As QaeModeEnum) As Task(Of BooleanResult)
        Function QaeChangeModeParams(params As IQae.ChangeModeParams) As Task(Of BooleanResult)
        Function QaeRequestCueItem(itemIndex As Integer) As Task(Of BooleanResult)
        Function QaeRequestPlayItem(itemIndex As Integer, reason As QnxtAudioEngine.QaeGoReasonEnum) As Task(Of BooleanResult)
        Function QaeDumpItem(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) As Task(Of BooleanResult)
        Function QaeToggleItemChainType(itemIndex As Integer) As Task(Of BooleanResult)
        Function LogReadDisplayItems(startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ObjectResult(Of ILog.ReadDisplayItemsResult))
        Function LogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As Task(Of ObjectResult(Of LogItems))
        Function LogSetItemChainType(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult)
        Function LogDeleteLogItem(reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of BooleanResult)
        Function LogRestoreLogItem(reference As Integer) As Task(Of BooleanResult)
        Function OnAirControlRequest() As Task(Of BooleanResult)
        Function OnAirControlRelease() As Task(Of BooleanResult)
        Function OnAirControlGetStatus() As Task(Of ObjectResult(Of OnAirControl.StatusEnum))
        Function FavouritesGetCurrentSet() As Task(Of ObjectResult(Of FavouritesSet))
        Function FavouritesGetSetsList(setsType As DbCoreShared.FavouritesTypeEnum) As Task(Of ObjectResult(Of FavouritesSetList))
        Function FavouritesReadSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet))
        Function FavouritesSetItem(setType As DbCoreShared.FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult)
        Function FavouritesPlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)
        Function FavouritesCueItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult)
        Function FavouritesPlaySplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
        Function FavouritesCueSplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult)
        Function QuickPlayMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult)
        Function QuickCueMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult)
        Function SplitsGetSplitStatus() As Task(Of ObjectResult(Of SplitStatus))
        Function SplitsSetSplitStatus(e As SplitStatus) As Task(Of BooleanResult)
        Function SplitsPerformSplitGroupAction(e As SplitGroupActionEventArgs) As Task(Of BooleanResult)
        Function SplitsPerformSplitBreakAction(e As SplitBreakActionEventArgs) As Task(Of BooleanResult)
        Function ReadSplitGroupInformation() As Task(Of ReadSplitGroupInformationResult)
        Function ReadSplitBreakLengths(breakDates As List(Of Date)) As Task(Of ReadSplitBreakLengthsResult)
        Function ReadCurrentSplitPlayerBreaks() As Task(Of ObjectResult(Of List(Of AdvertBreaks.AdvertBreak)))
        Function SplitPlayerStartEvents() As Task(Of BooleanResult)
        Function SplitPlayerStopEvents() As Task(Of BooleanResult)
        Function SetCurrentAndNextLogItems(currentItems As List(Of LogItem), awaitCompletion As Boolean) As Task(Of BooleanResult)
        Function SetCurrentShowInformation(info As ShowInformation) As Task(Of BooleanResult)
        Function SendSocialMessage(reference As String, message As String, source As Ocp.SendSocialMessageSourceEnum) As Task(Of BooleanResult)

    End Interface

    ''' <summary>What the playout manager hub calls on its clients.</summary>
    Public Interface IPlayoutManagerCallback

        ''' <summary>A QAE event sent to the clients of a station.</summary>
        Class QaeCallbackParams
        End Class

        Sub RemoteUserAuthenticated(userName As String)
        Sub SplitGroupActionByCallback(e As SplitGroupActionEventArgs)
        Sub SplitBreakActionByCallback(e As SplitBreakActionEventArgs)
        Sub SetCurrentAndNextLogItemsByCallback(e As NowPlayingEventArgs)
        Sub SetCurrentShowInformationByCallback(e As ShowInformationEventArgs)
        Sub SendSocialMessageByCallback(e As SocialMediaMessageEventArgs)

    End Interface

    ''' <summary>The QAE's items and events for a remote client.</summary>
    Public Interface IQaeProxy
        Function QaeGetCurrentItems() As ObjectResult(Of QaeItems)
        Function QaeStartEvents() As BooleanResult
        Function QaeStopEvents() As BooleanResult
    End Interface

    ''' <summary>The station's smart information (current item, weather, traffic, custom reports) for a remote client.</summary>
    Public Interface ISmartInfoProxy
        Function SmartInfoGetCurrentItem() As ObjectResult(Of SmartInfoItem)
        Function SmartInfoGetCurrentWeather() As ObjectResult(Of Weather.WeatherReport)
        Function SmartInfoGetCurrentTraffic() As ObjectResult(Of Traffic.TrafficReport)
        Function SmartInfoGetCurrentCustomReport(tabNumber As Integer) As ObjectResult(Of Custom.CustomTabReport)
    End Interface

End Namespace
