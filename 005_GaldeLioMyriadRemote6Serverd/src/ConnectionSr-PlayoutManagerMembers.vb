' Part 005's hub as a playout manager: the members of IPlayoutManager (and of the engine, QAE,
' smart-info and media-image contracts it inherits) that part 001's hub PlayoutManager implements and
' that no compiled piece of ConnectionSr implements yet. Each hands the call to the station's playout
' (the caller's PlayoutRemoteManagerClient) by the member's name and answers with what the playout
' answers, as the playout-remote pieces do; five answer with the hub's own member of the same name.
' They are private, so a hub client calling a member by name reaches the pieces' public members as
' the pieces join.
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr

    ''' <summary>
    ''' Calls the member on the caller's playout and answers with what it answers; when the link to
    ''' the playout was never opened or is not connected, or the call fails, answers the failure.
    ''' </summary>
    Private Async Function InvokePlayoutAsync(Of T)(failed As Func(Of String, T), method As String, ParamArray args As Object()) As Task(Of T)
        ' Everything from the session lookup to the remote call sits inside one Try. A missing
        ' session, a missing link or an error raised during the remote call all end as a failure
        ' result built by failed, so the exception itself does not reach the hub caller.
        Try
            ' The session is found by the SignalR connection id of the current call, so each
            ' caller reaches the playout client stored on its own session. If the lookup yields
            ' Nothing, the next line throws and the catch below turns that into the failure
            ' result.
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' The received date is stamped before the client checks, so a call refused for lack of
            ' a playout link still counts as activity on the session.
            remoteConnection.UpdateMessageReceivedDate()
            ' This null check must come before IsConnected, because reading IsConnected on a
            ' missing client would throw. ConnectToPlayout leaves the client as Nothing when it
            ' stops before creating one, and that case gets its own message here.
            If remoteConnection.PlayoutRemoteManagerClient Is Nothing Then Return failed(PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            ' A client that exists but is not connected gets a separate message, so the caller can
            ' tell a link that was never opened from one that is not currently up.
            If Not remoteConnection.PlayoutRemoteManagerClient.IsConnected Then Return failed(PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            ' method must name a member on the playout's hub, and args must match that member's
            ' parameters in count and order. The array is passed as the ParamArray itself, so each
            ' element becomes one argument. For FavouritesSetItem, for example, the playout
            ' receives setType, title, favouriteIndex and mediaId in that order. The answer is
            ' converted to T, and a failure during the await lands in the catch.
            Return Await remoteConnection.PlayoutRemoteManagerClient.HubProxy.Invoke(Of T)(method, args)
        Catch ex As Exception
            ' Whatever ___BRDebug.ReportError returns is handed to failed as the message. Only
            ' that text goes back to the caller, because failed takes a String and not the
            ' exception.
            Return failed(___BRDebug.ReportError(RESStringResources.CouldntFindConnectionErrorText, ex, True))
        End Try
    End Function

    Private Function PlayoutManagerAuthenticate(username As String, passwordMd5 As String) As Task(Of BooleanResult) Implements IPlayoutManager.Authenticate
        ' Each forwarding member gives the helper a lambda that wraps a failure message in its own
        ' return type. For BooleanResult members that means False plus the message, while a
        ' playout answer passes through untouched.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "Authenticate", username, passwordMd5)
    End Function

    Private Function PlayoutManagerAuthenticateWithApplicationType(username As String, passwordMd5 As String, appType As ClientApplicationTypeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.AuthenticateWithApplicationType
        ' appType travels as a third argument after the two credentials, so the playout receives
        ' the client type together with the login.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "AuthenticateWithApplicationType", username, passwordMd5, appType)
    End Function

    Private Function PlayoutManagerChangeStation(stationId As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.ChangeStation
        ' The pending task goes back to the caller without being awaited here. StationSelect
        ' further down instead blocks until the playout answers.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "ChangeStation", stationId)
    End Function

    Private Function PlayoutManagerDatabaseGetDescription() As ObjectResult(Of DatabaseDescription) Implements IPlayoutManager.DatabaseGetDescription
        ' This interface member is not a Task, so the call blocks the hub thread until the playout
        ' answers. GetAwaiter().GetResult() rethrows an exception unwrapped rather than as an
        ' AggregateException, but the helper already catches its own exceptions and returns a
        ' failure result instead.
        Return InvokePlayoutAsync(Of ObjectResult(Of DatabaseDescription))(Function(m) New ObjectResult(Of DatabaseDescription)(Nothing, m), "DatabaseGetDescription").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerDatabaseGetSettings() As ObjectResult(Of DatabaseSettings) Implements IPlayoutManager.DatabaseGetSettings
        ' This member blocks in the same way, and a failure carries Nothing as the settings.
        Return InvokePlayoutAsync(Of ObjectResult(Of DatabaseSettings))(Function(m) New ObjectResult(Of DatabaseSettings)(Nothing, m), "DatabaseGetSettings").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerFavouritesCueItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult) Implements IPlayoutManager.FavouritesCueItem
        ' A failure answers 0 with the message, so only the message separates a failure from a
        ' playout answer of 0.
        Return InvokePlayoutAsync(Of IntegerResult)(Function(m) New IntegerResult(0, m), "FavouritesCueItem", favouriteIndex, mediaId, playMode)
    End Function

    Private Function PlayoutManagerFavouritesCueSplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.FavouritesCueSplitGroup
        ' groupId and playMode are sent in that order, and no check is made on either here.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "FavouritesCueSplitGroup", groupId, playMode)
    End Function

    Private Function PlayoutManagerFavouritesGetCurrentSet() As Task(Of ObjectResult(Of FavouritesSet)) Implements IPlayoutManager.FavouritesGetCurrentSet
        ' No playout round trip is made on this line. The hub's own public FavouritesGetCurrentSet
        ' runs, and its task is returned as is, so its behaviour and errors apply unchanged to
        ' this interface member.
        Return FavouritesGetCurrentSet()
    End Function

    Private Function PlayoutManagerFavouritesGetSetsList(setsType As DbCoreShared.FavouritesTypeEnum) As Task(Of ObjectResult(Of FavouritesSetList)) Implements IPlayoutManager.FavouritesGetSetsList
        ' setsType is handed unchanged to the hub's own FavouritesGetSetsList. This private member
        ' only ties that method to the interface under another name.
        Return FavouritesGetSetsList(setsType)
    End Function

    Private Function PlayoutManagerFavouritesPlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult) Implements IPlayoutManager.FavouritesPlayItem
        ' This member takes the same arguments and the same 0 failure value as FavouritesCueItem;
        ' only the remote member name differs.
        Return InvokePlayoutAsync(Of IntegerResult)(Function(m) New IntegerResult(0, m), "FavouritesPlayItem", favouriteIndex, mediaId, playMode)
    End Function

    Private Function PlayoutManagerFavouritesPlaySplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.FavouritesPlaySplitGroup
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "FavouritesPlaySplitGroup", groupId, playMode)
    End Function

    Private Function PlayoutManagerFavouritesReadSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet)) Implements IPlayoutManager.FavouritesReadSet
        ' title is sent exactly as given. A failure answers Nothing as the set.
        Return InvokePlayoutAsync(Of ObjectResult(Of FavouritesSet))(Function(m) New ObjectResult(Of FavouritesSet)(Nothing, m), "FavouritesReadSet", setsType, title)
    End Function

    Private Function PlayoutManagerFavouritesSetItem(setType As DbCoreShared.FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.FavouritesSetItem
        ' The four values are sent in declaration order, which must match the playout member's
        ' parameters.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "FavouritesSetItem", setType, title, favouriteIndex, mediaId)
    End Function

    ' ConnectionSr-PlayoutRemote.MediaEngineVersionAndEvents.vb holds this member too, under #If PLAYOUT = 1, which this build does not set.
    Private Function PlayoutManagerGetApplicationVersion() As Task(Of ObjectResult(Of ApplicationVersion)) Implements IPlayoutManager.GetApplicationVersion
        ' A failure carries Nothing as the version, and the task is left for the caller to await.
        Return InvokePlayoutAsync(Of ObjectResult(Of ApplicationVersion))(Function(m) New ObjectResult(Of ApplicationVersion)(Nothing, m), "GetApplicationVersion")
    End Function

    ' ConnectionSr-PlayoutRemote.MediaEngineVersionAndEvents.vb holds this member too, under #If PLAYOUT = 1, which this build does not set.
    Private Function PlayoutManagerGetMediaEngineEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String))) Implements IPlayoutManager.GetMediaEngineEncodersStateAsync
        ' A failure carries Nothing rather than an empty list, so callers need to handle a missing
        ' list.
        Return InvokePlayoutAsync(Of ObjectResult(Of List(Of String)))(Function(m) New ObjectResult(Of List(Of String))(Nothing, m), "GetMediaEngineEncodersStateAsync")
    End Function

    Private Function PlayoutManagerGetProfileName() As StringResult Implements IPlayoutManager.GetProfileName
        ' This member blocks the calling thread until the playout answers with the profile name or
        ' the failure.
        Return InvokePlayoutAsync(Of StringResult)(Function(m) New StringResult(False, m), "GetProfileName").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerLogDeleteLogItem(reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.LogDeleteLogItem
        ' The reference and both flags go to the playout unchanged, and every combination of the
        ' two flags is forwarded without a check here.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "LogDeleteLogItem", reference, softDelete, deleteVoiceLink)
    End Function

    Private Function PlayoutManagerLogReadDisplayItems(startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ObjectResult(Of ILog.ReadDisplayItemsResult)) Implements IPlayoutManager.LogReadDisplayItems
        ' This member is served by the hub's own LogReadDisplayItems, which receives both
        ' sequences unchanged.
        Return LogReadDisplayItems(startSequence, endSequence)
    End Function

    Private Function PlayoutManagerLogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As Task(Of ObjectResult(Of LogItems)) Implements IPlayoutManager.LogReadDisplayItemsForHours
        ' The two hour bases and the populate flag are sent unchanged. A failure carries Nothing
        ' as the items.
        Return InvokePlayoutAsync(Of ObjectResult(Of LogItems))(Function(m) New ObjectResult(Of LogItems)(Nothing, m), "LogReadDisplayItemsForHours", startSequenceBase, endSequenceBase, populateMissingSequences)
    End Function

    Private Function PlayoutManagerLogRestoreLogItem(reference As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.LogRestoreLogItem
        ' Only the reference is sent; the restore itself happens on the playout.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "LogRestoreLogItem", reference)
    End Function

    Private Function PlayoutManagerLogSetItemChainType(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.LogSetItemChainType
        ' The sequence object and the new chain type are sent as two arguments for the playout to
        ' apply.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "LogSetItemChainType", itemSequence, newChainType)
    End Function

    ' ConnectionSr-PlayoutRemote.MediaEngineVersionAndEvents.vb holds this member too, under #If PLAYOUT = 1, which this build does not set.
    Private Function PlayoutManagerMediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.MediaEngineStartEvents
        ' rapidPositionUpdates is sent unchanged, and the playout's answer is returned.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "MediaEngineStartEvents", rapidPositionUpdates)
    End Function

    ' ConnectionSr-PlayoutRemote.MediaEngineVersionAndEvents.vb holds this member too, under #If PLAYOUT = 1, which this build does not set.
    Private Function PlayoutManagerMediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.MediaEngineStopEvents
        ' Stopping events takes the same flag as starting them and sends it in the same way.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "MediaEngineStopEvents", rapidPositionUpdates)
    End Function

    Private Function PlayoutManagerMediaReadImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As ObjectResult(Of Byte()) Implements IPlayoutManager.MediaReadImage
        ' This member blocks until the image arrives. A failure carries Nothing instead of a byte
        ' array, so callers must check before reading the bytes.
        Return InvokePlayoutAsync(Of ObjectResult(Of Byte()))(Function(m) New ObjectResult(Of Byte())(Nothing, m), "MediaReadImage", mediaId, imageType).GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerOnAirControlGetStatus() As Task(Of ObjectResult(Of OnAirControl.StatusEnum)) Implements IPlayoutManager.OnAirControlGetStatus
        ' Nothing converted to an enum in VB is the enum's zero value, so a failure carries that
        ' value alongside the message.
        Return InvokePlayoutAsync(Of ObjectResult(Of OnAirControl.StatusEnum))(Function(m) New ObjectResult(Of OnAirControl.StatusEnum)(Nothing, m), "OnAirControlGetStatus")
    End Function

    Private Function PlayoutManagerOnAirControlRelease() As Task(Of BooleanResult) Implements IPlayoutManager.OnAirControlRelease
        ' No arguments are sent; the release goes over this session's own playout client.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "OnAirControlRelease")
    End Function

    Private Function PlayoutManagerOnAirControlRequest() As Task(Of BooleanResult) Implements IPlayoutManager.OnAirControlRequest
        ' The request goes over the same client link with no arguments, and the playout's Boolean
        ' is passed back.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "OnAirControlRequest")
    End Function

    Private Function PlayoutManagerQaeChangeMode(mode As QaeModeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.QaeChangeMode
        ' The mode enum is the only argument sent.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "QaeChangeMode", mode)
    End Function

    Private Function PlayoutManagerQaeChangeModeParams(params As IQae.ChangeModeParams) As Task(Of BooleanResult) Implements IPlayoutManager.QaeChangeModeParams
        ' The whole params object is sent as one argument and must be something the link can
        ' serialise.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "QaeChangeModeParams", params)
    End Function

    Private Function PlayoutManagerQaeGetCurrentItems() As ObjectResult(Of QaeItems) Implements IPlayoutManager.QaeGetCurrentItems
        ' This member blocks until the playout returns the current items.
        Return InvokePlayoutAsync(Of ObjectResult(Of QaeItems))(Function(m) New ObjectResult(Of QaeItems)(Nothing, m), "QaeGetCurrentItems").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerQaeGo() As Task(Of BooleanResult) Implements IPlayoutManager.QaeGo
        ' QaeGo sends no arguments and returns the playout's answer as a pending task.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "QaeGo")
    End Function

    Private Function PlayoutManagerQaeRequestCueItem(itemIndex As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.QaeRequestCueItem
        ' itemIndex is not range-checked here, so any value reaches the playout.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "QaeRequestCueItem", itemIndex)
    End Function

    Private Function PlayoutManagerQaeStartEvents() As BooleanResult Implements IPlayoutManager.QaeStartEvents
        ' This member blocks until the playout confirms that it has started events or until the
        ' failure is built.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "QaeStartEvents").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerQaeStopEvents() As BooleanResult Implements IPlayoutManager.QaeStopEvents
        ' This member blocks in the same way as QaeStartEvents.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "QaeStopEvents").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerQuickCueMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult) Implements IPlayoutManager.QuickCueMediaItem
        ' This call is answered by the hub's own QuickCueMediaItem with the same mediaId and
        ' params, not by a forwarded call.
        Return QuickCueMediaItem(mediaId, params)
    End Function

    Private Function PlayoutManagerQuickPlayMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult) Implements IPlayoutManager.QuickPlayMediaItem
        ' This call is answered by the hub's own QuickPlayMediaItem in the same way.
        Return QuickPlayMediaItem(mediaId, params)
    End Function

    Private Function PlayoutManagerReadCurrentSplitPlayerBreaks() As Task(Of ObjectResult(Of List(Of AdvertBreaks.AdvertBreak))) Implements IPlayoutManager.ReadCurrentSplitPlayerBreaks
        ' A failure carries Nothing in place of the list of advert breaks.
        Return InvokePlayoutAsync(Of ObjectResult(Of List(Of AdvertBreaks.AdvertBreak)))(Function(m) New ObjectResult(Of List(Of AdvertBreaks.AdvertBreak))(Nothing, m), "ReadCurrentSplitPlayerBreaks")
    End Function

    Private Function PlayoutManagerReadSplitGroupInformation() As Task(Of IPlayoutManager.ReadSplitGroupInformationResult) Implements IPlayoutManager.ReadSplitGroupInformation
        ' This result type builds its failure from the message alone, unlike the ObjectResult
        ' members, which also pass Nothing.
        Return InvokePlayoutAsync(Of IPlayoutManager.ReadSplitGroupInformationResult)(Function(m) New IPlayoutManager.ReadSplitGroupInformationResult(m), "ReadSplitGroupInformation")
    End Function

    Private Function PlayoutManagerSmartInfoGetCurrentCustomReport(tabNumber As Integer) As ObjectResult(Of Custom.CustomTabReport) Implements IPlayoutManager.SmartInfoGetCurrentCustomReport
        ' tabNumber is sent unchanged, and the call blocks until the report or the failure
        ' returns.
        Return InvokePlayoutAsync(Of ObjectResult(Of Custom.CustomTabReport))(Function(m) New ObjectResult(Of Custom.CustomTabReport)(Nothing, m), "SmartInfoGetCurrentCustomReport", tabNumber).GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerSmartInfoGetCurrentItem() As ObjectResult(Of SmartInfoItem) Implements IPlayoutManager.SmartInfoGetCurrentItem
        ' This member blocks until the playout returns the current smart-info item.
        Return InvokePlayoutAsync(Of ObjectResult(Of SmartInfoItem))(Function(m) New ObjectResult(Of SmartInfoItem)(Nothing, m), "SmartInfoGetCurrentItem").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerSmartInfoGetCurrentTraffic() As ObjectResult(Of Traffic.TrafficReport) Implements IPlayoutManager.SmartInfoGetCurrentTraffic
        ' This member blocks until the current traffic report or the failure returns.
        Return InvokePlayoutAsync(Of ObjectResult(Of Traffic.TrafficReport))(Function(m) New ObjectResult(Of Traffic.TrafficReport)(Nothing, m), "SmartInfoGetCurrentTraffic").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerSmartInfoGetCurrentWeather() As ObjectResult(Of Weather.WeatherReport) Implements IPlayoutManager.SmartInfoGetCurrentWeather
        ' This member blocks until the current weather report or the failure returns.
        Return InvokePlayoutAsync(Of ObjectResult(Of Weather.WeatherReport))(Function(m) New ObjectResult(Of Weather.WeatherReport)(Nothing, m), "SmartInfoGetCurrentWeather").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerSplitPlayerStartEvents() As Task(Of BooleanResult) Implements IPlayoutManager.SplitPlayerStartEvents
        ' The start of split-player events is forwarded with no arguments.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "SplitPlayerStartEvents")
    End Function

    ' ConnectionSr-BRLive.LiveRoomJoinAndSplitStop.vb (under #If PLAYOUT Or RESLIVE) implements this member too: its copy replaces this one when the piece joins.
    Private Function PlayoutManagerSplitPlayerStopEvents() As Task(Of BooleanResult) Implements IPlayoutManager.SplitPlayerStopEvents
        ' In this build, stopping split-player events is forwarded just as starting them is.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "SplitPlayerStopEvents")
    End Function

    Private Function PlayoutManagerSplitsGetSplitStatus() As Task(Of ObjectResult(Of SplitStatus)) Implements IPlayoutManager.SplitsGetSplitStatus
        ' A failure carries Nothing as the split status.
        Return InvokePlayoutAsync(Of ObjectResult(Of SplitStatus))(Function(m) New ObjectResult(Of SplitStatus)(Nothing, m), "SplitsGetSplitStatus")
    End Function

    Private Function PlayoutManagerSplitsPerformSplitBreakAction(e As SplitBreakActionEventArgs) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsPerformSplitBreakAction
        ' The event args object is sent whole as the only argument.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "SplitsPerformSplitBreakAction", e)
    End Function

    Private Function PlayoutManagerSplitsPerformSplitGroupAction(e As SplitGroupActionEventArgs) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsPerformSplitGroupAction
        ' The group action args are sent whole, in the same way as the break action.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "SplitsPerformSplitGroupAction", e)
    End Function

    Private Function PlayoutManagerSplitsSetSplitStatus(e As SplitStatus) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsSetSplitStatus
        ' The status object given here is sent to the playout to apply, and its Boolean answer is
        ' returned.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "SplitsSetSplitStatus", e)
    End Function

    Private Function PlayoutManagerStationGetOpenStations() As Task(Of ObjectResult(Of List(Of StationInfo))) Implements IPlayoutManager.StationGetOpenStations
        ' A failure carries Nothing rather than an empty station list.
        Return InvokePlayoutAsync(Of ObjectResult(Of List(Of StationInfo)))(Function(m) New ObjectResult(Of List(Of StationInfo))(Nothing, m), "StationGetOpenStations")
    End Function

    Private Function PlayoutManagerStationGetSelectedEnablerCodeInfo() As Task(Of ObjectResult(Of StationEnablerCodeInfo)) Implements IPlayoutManager.StationGetSelectedEnablerCodeInfo
        ' A failure carries Nothing as the enabler code info.
        Return InvokePlayoutAsync(Of ObjectResult(Of StationEnablerCodeInfo))(Function(m) New ObjectResult(Of StationEnablerCodeInfo)(Nothing, m), "StationGetSelectedEnablerCodeInfo")
    End Function

    Private Function PlayoutManagerStationGetSelectedInformation() As ObjectResult(Of StationInfo) Implements IPlayoutManager.StationGetSelectedInformation
        ' This member blocks until the selected station's information or the failure returns.
        Return InvokePlayoutAsync(Of ObjectResult(Of StationInfo))(Function(m) New ObjectResult(Of StationInfo)(Nothing, m), "StationGetSelectedInformation").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerStationGetSelectedSettings() As ObjectResult(Of StationSettings) Implements IPlayoutManager.StationGetSelectedSettings
        ' This member blocks until the selected station's settings or the failure returns.
        Return InvokePlayoutAsync(Of ObjectResult(Of StationSettings))(Function(m) New ObjectResult(Of StationSettings)(Nothing, m), "StationGetSelectedSettings").GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerStationSelect(stationId As Integer) As BooleanResult Implements IPlayoutManager.StationSelect
        ' stationId is sent unchanged, and the calling thread waits for the playout's answer.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "StationSelect", stationId).GetAwaiter().GetResult()
    End Function

    Private Function PlayoutManagerStationSelectBySplitExternalReference(externalReference As String) As BooleanResult Implements IPlayoutManager.StationSelectBySplitExternalReference
        ' The external reference string is sent as given, and the call blocks until the playout
        ' answers.
        Return InvokePlayoutAsync(Of BooleanResult)(Function(m) New BooleanResult(False, m), "StationSelectBySplitExternalReference", externalReference).GetAwaiter().GetResult()
    End Function

End Class
