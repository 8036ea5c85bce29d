' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the hub contract members that part 005's media catalog pieces (ConnectionSr-Media
' .ArtistGroupCollections, .ReadMediaPackets, .MediaPacketItems, .AdvertLines, .AdvertBreaksAndFutureMoves,
' .FutureMoveEdits, .FutureMovesReportAndExternalReferences, .MediaPackAndPersonalJumps,
' .MediaJumpsAndUsedByReport, .ChangeNotificationAndStatistics, .CountsDurationAndCueFile, .ImportReportAndDecks:
' artist groups, decks, packets, adverts, future moves, external references, jumps, statistics, item counts, cue files)
' implement, with the signatures they implement them with. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Adverts
Imports GaldeLio.MyriadDatabaseCore6.FutureMoves
Imports GaldeLio.MyriadDatabaseCore6.Packets
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Reports.Adverts
Imports GaldeLio.MyriadDatabaseCore6.Reports.Media
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPublicData.Core.Artists

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IMediaSr
        Function RemoveArtistFromArtistGroup(artistGroupId As Integer, artistId As Integer, flags As MyriadMedia.WriteArtistGroupFlags) As Task(Of BooleanResult)
        Function ReadAvailableArtistGroupCollections() As Task(Of ObjectResult(Of List(Of MPDArtistGroupCollectionInfo)))
        Function ReadArtistGroupCollection(collectionId As Integer) As Task(Of ObjectResult(Of MPDArtistGroupCollection))
        Function UploadArtistGroups(forceUpload As Boolean) As Task(Of BooleanResult)
        Function AddMediaItemToDeck(mediaId As Integer, actualStationId As Integer, newCategoryNumber As Integer, action As MyriadMedia.AddItemToDeckActionEnum, moveFromCategoryNumber As Integer) As Task(Of BooleanResult)
        Function ReadMediaPacketsForItem(stationId As Integer, mediaId As Integer) As Task(Of ObjectResult(Of List(Of ReadMediaPacketsForItemResult)))
        Function ReadAllMediaPackets(stationId As Integer, itemType As MediaItemTypes?, categoryNumber As Integer?, readPacketItems As Boolean) As Task(Of ObjectResult(Of List(Of MediaPacket)))
        Function ReadMediaPacketInfo(packetReference As Integer) As Task(Of ObjectResult(Of MediaPacketInfo))
        Function ReadMediaPacket(packetReference As Integer) As Task(Of ObjectResult(Of MediaPacket))
        Function AddItemToMediaPacket(stationId As Integer, item As MediaPacketItem) As Task(Of IntegerResult)
        Function RemoveItemFromMediaPacket(packet As MediaPacketInfo, mediaId As Integer) As Task(Of BooleanResult)
        Function UpdateMediaPacketItemPlayTargetAndCount(item As MediaPacketItem) As Task(Of BooleanResult)
        Function EnsureMediaItemIsCorrectCategory(item As MediaItem, stationId As Integer, requiredItemType As MediaItemTypes, requiredCategory As Integer) As Task(Of BooleanResult)
        Function ReadAllAdvertLines(mediaId As Integer, stationId As Integer?) As Task(Of ObjectResult(Of List(Of AdvertLine)))
        Function ReadAdvertsDisplay(params As ReadAdvertsParams) As Task(Of ObjectResult(Of List(Of AdvertViewModel)))
        Function ReadAllAdvertisers() As Task(Of ObjectResult(Of List(Of Advertiser)))
        Function WriteAdvertLines(mediaId As Integer, lines As List(Of AdvertLine)) As Task(Of BooleanResult)
        Function ReadLogAdvertBreaksInformation(stationId As Integer, searchParams As ReadAdvertsParams, viewType As IMediaSr.LogAdvertBreaksInformationEnum) As Task(Of ObjectResult(Of LogAdvertInformationResult))
        Function ReadLogAdvertSchedulingAchievedInformation(stationId As Integer, searchParams As ReadAdvertsParams, progress As ProgressClass, ct As Threading.CancellationToken) As Task(Of ObjectResult(Of List(Of AdvertReportDay)))
        Function ReadStationMediaItemFutureMoves(attributeStationId As Integer, itemsOnOrBeforeDateUtc As Date) As Task(Of ObjectResult(Of List(Of MediaItemFutureMove)))
        Function ReadMediaItemFutureMoves(mediaId As Integer, attributesStationId As Integer?) As Task(Of ObjectResult(Of List(Of MediaItemFutureMove)))
        Function WriteNewMediaItemFutureMove(futureMove As MediaItemFutureMove) As Task(Of IntegerResult)
        Function DeleteMediaItemFutureMove(reference As Integer) As Task(Of BooleanResult)
        Function UpdateMediaItemFutureMoveStatus(reference As Integer, status As FutureMoveStatusEnum) As Task(Of BooleanResult)
        Function ReadPendingStationMediaItemFutureMoves(attributeStationId As Integer?) As Task(Of ObjectResult(Of List(Of MediaItemFutureMove)))
        Function RunMediaFutureMovesReport(params As MediaFutureMovesReport.MediaFutureMovesReportParams) As Task(Of ObjectResult(Of List(Of ReportItem)))
        Function ReadMediaIdsByExternalReferenceAsync(externalReference As String, ignoreMediaId As Integer?) As Task(Of ObjectResult(Of List(Of Integer)))
        Function SetMediaItemExternalReferenceAsync(mediaId As Integer, externalReference As String) As Task(Of BooleanResult)
        Function ReadSharedMediaJumps() As Task(Of ObjectResult(Of List(Of MediaJumpItem)))
        Function WritePersonalMediaJumps(jumps As List(Of MediaJumpItem)) As Task(Of BooleanResult)
        Function WriteSharedMediaJumps(jumps As List(Of MediaJumpItem)) As Task(Of BooleanResult)
        Function ReadMediaUsedByReport(mediaId As Integer) As Task(Of ObjectResult(Of List(Of ReportItem)))
        Function ReadStationsItemAllAttributesCounts(stationId As Integer) As Task(Of ObjectResult(Of List(Of ItemCountByAttributeStructure)))
        Function ReadStationsItemCountsByAttribute(stationId As Integer, params As ReadStationsItemCountsByAttributesParams) As Task(Of ObjectResult(Of List(Of ItemCountByAttributeStructure)))
        Function ReadMediaTotalDuration(includeRecycledMedia As Boolean) As Task(Of TimeSpanResult)
        Function ParseCueFileContents(params As ParseCueFileParams) As Task(Of ObjectResult(Of List(Of MediaNowPlayingItem)))
    End Interface

    Partial Public Interface IScheduleSr
        Function ReadDeckItems(itemType As MediaItemTypes, categoryNumber As Integer, order As ReadDeckItemsOrderEnum) As Task(Of ObjectResult(Of List(Of MediaDeckItemExtended)))
        Function CheckDeckIntegrityAsync(itemType As MediaItemTypes) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr
        Function InstallMediaPackFromURLByTask(startMediaId As Integer, url As String, attributesStationId As Integer, callbackId As Integer) As Task(Of GuidResult)
        Function ReadPersonalMediaJumps() As Task(Of ObjectResult(Of List(Of MediaJumpItem)))
    End Interface

    Partial Public Interface IDatabaseSr
        Function ReadMediaStatistics(fullDetails As Boolean) As Task(Of ObjectResult(Of MediaStatistics))
    End Interface

    Partial Public Interface IReportsSr
        Function ReadAdvancedMediaStatistics(fullDetails As Boolean) As Task(Of ObjectResult(Of List(Of ReportItem)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface ICredentialsSr
        Function RequestMediaChangeNotificationAsync(startMediaId As Integer, endMediaId As Integer, notificationReference As Integer) As Task(Of BooleanResult)
    End Interface

End Namespace
