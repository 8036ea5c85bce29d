Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Adverts
Imports GaldeLio.MyriadDatabaseCore6.FutureMoves
Imports GaldeLio.MyriadDatabaseCore6.Packets
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Serverd
Imports Xunit

''' <summary>
''' Part 005's media catalog through its hub, as a signed-in session with station 1 calls it (the
''' program's Application and engine in a domain of their own, as Part005MediaTests has them): media
''' packets, future moves, advert lines, decks (places, play counts, shuffles and squashes) and item
''' counts, jumps, cue sheets, statistics, the duplicate-media and scheduled-log reports, images, media
''' ranges and external references, each written and read back.
''' </summary>
Public Class Part005MediaCatalogTests
    Implements IDisposable

    ''' <summary>
    ''' The domain each test instance runs its host in; xUnit builds a new instance of the class for
    ''' each test, so each test gets a fresh domain, and unloading it in Dispose throws away the
    ''' sessions, users and database state the host set up.
    ''' </summary>
    Private ReadOnly _Domain As AppDomain
    ''' <summary>
    ''' The host as CreateInstanceAndUnwrap hands it back from the other domain; the tests pass it
    ''' only strings, integers and named flags and compare the strings it returns, so no program
    ''' objects cross the boundary.
    ''' </summary>
    Private ReadOnly _Host As Part005MediaCatalogHost

    Public Sub New()
        ' The GUID in "N" format (32 hex digits, no hyphens) keeps each domain's name unique, and
        ' the ApplicationBase is the test output folder so the host's assembly and the assemblies
        ' it references resolve there.
        _Domain = AppDomain.CreateDomain("part005-catalog-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        ' The host is found by its assembly's full name and its type's full name; DirectCast needs
        ' the unwrapped object to be a Part005MediaCatalogHost or it throws.
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part005MediaCatalogHost).Assembly.FullName, GetType(Part005MediaCatalogHost).FullName), Part005MediaCatalogHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unloading the domain is the only cleanup; temp folders made by the host are left on
        ' disk, apart from the import report file, which ReadImportReport deletes itself.
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub AnItemAddedToAMediaPacketIsReadBackWithItsPlayTargetAndShowsInTheUsedByReportUntilRemoved()
        ' With no loginName the session's user is "presenter"; the tests that expect refusals pass
        ' "reporter" instead.
        _Host.OpenCatalogSession("packets-1")

        ' Expected: item 21 is read back with the target 3 and count 1 set after the add, the
        ' packet found for the item is named Summer, the used-by report's line has the caption
        ' "Media packet" and the packet's name as its value, and the packet holds no items after
        ' the removal.
        Assert.Equal("21 target 3 played 1 | Summer | Media packet Summer | after removal 0", _Host.PacketRoundTrip("packets-1", 21, "Summer"))
    End Sub

    <Fact>
    Public Sub AddingToAMediaPacketIsRefusedWithoutTheSchedulingPermission()
        _Host.OpenCatalogSession("packets-2", loginName:="reporter")

        Dim refused = _Host.AddToNewPacket("packets-2", 22, "Winter")

        ' Contains is used because AddToNewPacket returns the message followed by " | items n".
        Assert.Contains("No permissions to edit media item scheduling info cannot change the deck", refused)
        ' The item count comes from reading the packet back, so "items 0" shows that the refused
        ' add left nothing behind.
        Assert.EndsWith("items 0", refused)
    End Sub

    <Fact>
    Public Sub AFutureMoveIsWrittenReportedCompletedAndDeleted()
        _Host.OpenCatalogSession("moves-1")

        ' Expected: one move pending before it is marked Completed and none after, its status read
        ' back as Completed, the report's caption made of the item's id and title, and no moves
        ' left for the due date once it is deleted.
        Assert.Equal("pending 1, then 0 | Completed | 31 Moving Song | after delete 0", _Host.FutureMoveRoundTrip("moves-1", 31, "Moving Song"))
    End Sub

    <Fact>
    Public Sub AdvertLinesWrittenForAnItemAreReadBackForTheirStation()
        _Host.OpenCatalogSession("adverts-1")

        ' Lines are written for stations 1 and 2, and reading them for station 1 must give just
        ' one; the adverts display, read with default parameters, lists item 41.
        Assert.Equal("lines at station 1: 1 | display 41", _Host.AdvertLinesRoundTrip("adverts-1", 41))
    End Sub

    <Fact>
    Public Sub TheAdvertsReadAreTheItemsWithAdvertLinesForTheStationAskedFor()
        _Host.OpenCatalogSession("adverts-2")

        ' Item 42 has a line for station 1 only and item 43 a line with StationId left at its
        ' default. The test expects station 2 to see only 43, station -1 to see both, and 42 to be
        ' found at station 1 with its item's title but not at station 2.
        Assert.Equal("station 2: 43 | all: 42,43 | 42 at station 1: 42 Car Dealer | 42 at station 2: none", _Host.AdvertsRoundTrip("adverts-2", 42, 43))
    End Sub

    <Fact>
    Public Sub AnItemAddedToADeckIsListedAndCountedByItsCategory()
        _Host.OpenCatalogSession("decks-1")

        ' Expected: the deck for category 7 holds item 51, the category count at station 1 is one
        ' item, and the deck integrity check answers True.
        Assert.Equal("deck 51 | Category 7: 1 | integrity True", _Host.DeckRoundTrip("decks-1", 51, 7))
    End Sub

    <Fact>
    Public Sub ADecksPlacesAndPlayCountsAreWrittenSquashedShuffledAndClearedAndReadBack()
        _Host.OpenCatalogSession("decks-2")

        ' Positions are (3 - index) × 10, so 51 gets 30, 52 gets 20 and 53 gets 10, and the
        ' natural order reads back 53,52,51. Squashing is expected to renumber them 1,2,3, the
        ' shuffle to give a new order that reads back the same, and clearing 52 to leave it a play
        ' count of 0.
        Assert.Equal("answered True,True,True | written 53,52,51 at 10,20,30 played 5 | squashed 1,2,3 | shuffled into a new order read back True | cleared 52: 0",
                     _Host.DeckPlacesRoundTrip("decks-2", 7, 51, 52, 53))
    End Sub

    <Fact>
    Public Sub ShufflingADeckIsRefusedWithoutTheSchedulingPermission()
        _Host.OpenCatalogSession("decks-4", loginName:="reporter")

        ' The answer is the shuffle's Success followed by its failure message, so a refusal reads
        ' "False " plus the text.
        Assert.Equal("False No permissions to edit media item scheduling cannot shuffle deck", _Host.ShuffleAnswer("decks-4", 7))
    End Sub

    <Fact>
    Public Sub AChangeToAnItemNotInTheDeckIsRefusedAndKeepsNothing()
        _Host.OpenCatalogSession("decks-3")

        ' The batch holds changes for item 54 (in the deck) and item 55 (outside it). The test
        ' expects the write to answer False, the in-deck item to keep a play count of 0, so no
        ' part of the batch is applied, and clearing 55 to be refused with this message.
        Assert.Equal("False | played 0 | Media item 55 is not in category 7's deck", _Host.DeckRefusal("decks-3", 7, 54, 55))
    End Sub

    <Fact>
    Public Sub TheDuplicateMediaReportGroupsTheItemsWithTheSameTitleAndArtist()
        _Host.OpenCatalogSession("duplicates-1")

        ' Items 11 and 13 differ only in letter case, 12 has another artist and 14 another title,
        ' so the test expects exactly one group: 11 and 13.
        Assert.Equal("11,13", _Host.DuplicateMediaReport("duplicates-1"))
    End Sub

    <Fact>
    Public Sub TheScheduledLogReportsAreBuiltFromTheLogThePlayLogAndTheClockAssignments()
        _Host.OpenCatalogSession("log-reports-1")

        ' 12:00 holds the 3:00 song and the 0:30 advert, so 2 items and 3:30; 13:00 holds the song
        ' alone. The song played at 12:05, so only the advert is unplayed at 12:00. At 13:00 the
        ' song is unplayed and "Extra", played at 13:10, was never scheduled. Only 12:00 has a
        ' clock in the default set "Week".
        Assert.Equal(String.Join(vbLf,
                                 "information: 2027-03-01 12:00 2 items, 00:03:30; 2027-03-01 13:00 1 items, 00:03:00",
                                 "summary: 2027-03-01 12:00 Song 1; Advert 1; 2027-03-01 13:00 Song 1",
                                 "discrepancies: 2027-03-01 12:00 Ad: scheduled, not played; 2027-03-01 13:00 Song A: scheduled, not played; 2027-03-01 13:00 Extra: played, not scheduled",
                                 "item 21: 2027-03-01 12:00 Song A; 2027-03-01 13:00 Song A",
                                 "clocks: 2027-03-01 12:00 Week: Breakfast; 2027-03-01 13:00 No clock assigned"),
                     _Host.ScheduledLogReports("log-reports-1"))
    End Sub

    <Fact>
    Public Sub SharedAndPersonalJumpsAreKeptApartAndReadBack()
        _Host.OpenCatalogSession("jumps-1")

        ' The shared list is written with a second entry whose MediaId is 0; the expected text has
        ' only item 61, so that entry must not come back.
        Assert.Equal("shared 61 Top of hour | personal 62 My intro", _Host.JumpsRoundTrip("jumps-1"))
    End Sub

    <Fact>
    Public Sub ACueSheetIsReadIntoItsTracks()
        _Host.OpenCatalogSession("cue-1")
        ' The sheet's top-level PERFORMER covers track 01, which has none of its own, while track
        ' 02 names its own performer; INDEX times are minutes:seconds:frames.
        Dim sheet = String.Join(vbLf, "PERFORMER ""Various""", "FILE ""mix.wav"" WAVE", "  TRACK 01 AUDIO", "    TITLE ""Opening""",
                                "    INDEX 01 00:00:00", "  TRACK 02 AUDIO", "    TITLE ""Second""", "    PERFORMER ""The Band""", "    INDEX 01 03:10:30")

        ' Cue sheet frames run at 75 a second, so 03:10:30 is 3 min 10 s plus 30/75 = 0.4 s.
        ' TimeSpan's default format prints that as 00:03:10.4000000, and a zero start as 00:00:00.
        Assert.Equal("Various - Opening @ 00:00:00; The Band - Second @ 00:03:10.4000000", _Host.ParseCueSheet("cue-1", sheet))
    End Sub

    <Fact>
    Public Sub TheHubsStatisticsCountTheItemsAndTheirTypes()
        _Host.OpenCatalogSession("stats-1")

        ' The host writes a 3-minute song and a 30-second advert, so two items with a total of
        ' 3:30, and the advanced report lists one of each type.
        Assert.Equal("items 2, 00:03:30 long | Media items 2; Total length 00:03:30; Advert 1; Song 1", _Host.Statistics("stats-1"))
    End Sub

    <Fact>
    Public Sub TheAdvertReportsFindTheAdvertsInTheStationsLog()
        _Host.OpenCatalogSession("log-adverts-1")

        ' The station log gets advert 91 and song 92 in the same hour; the breaks report is
        ' expected to list only 91, and the achieved report one day with one advert scheduled.
        Assert.Equal("adverts 91 | days 1 with 1", _Host.LogAdvertReports("log-adverts-1", 91, 92))
    End Sub

    <Fact>
    Public Sub AnImportReportIsReadFromTheImportWizardsLogFolderWhateverFolderTheNameGives()
        _Host.OpenCatalogSession("import-1")

        ' The name passed to the hub has "../elsewhere/" in front of it, yet the file's text is
        ' expected back, so only the file name is expected to count.
        Assert.Equal("12 items imported", _Host.ReadImportReport("import-1", "12 items imported"))
    End Sub

    <Fact>
    Public Sub InstallingAMediaPackIsRefusedWithoutAnAddressOrWithoutThePermission()
        _Host.OpenCatalogSession("pack-1", loginName:="reporter")

        ' A blank address (one space) is expected to be refused with its own message, even for a
        ' user who may not import packs at all.
        Assert.Equal("No URL supplied", _Host.InstallMediaPack("pack-1", " "))
        ' With an address present, the permission refusal is the expected answer.
        Assert.Equal("No permission to import media packs", _Host.InstallMediaPack("pack-1", "http://localhost/pack.zip"))
    End Sub

    <Fact>
    Public Sub AnArtistRemovedFromAnArtistGroupLeavesTheOthersInIt()
        _Host.OpenCatalogSession("groups-1")

        ' Artists 5 and 6 are added and 5 is removed, so only 6 should remain in the group.
        Assert.Equal("Rock legends: 6", _Host.ArtistGroupRoundTrip("groups-1", "Rock legends", 5, 6))
    End Sub

    <Fact>
    Public Sub AnItemsImagesAreReadThroughTheHubAsFileNamesAndKeepTheirLocations()
        _Host.OpenCatalogSession("images-1")

        ' Both hub reads are expected to give only the file name, while the item read straight
        ' from the database keeps the full location.
        Assert.Equal("cover.jpg | cover.jpg | /media/art/cover.jpg", _Host.ImagesRoundTrip("images-1", 73, "/media/art/cover.jpg"))
    End Sub

    <Fact>
    Public Sub AMediaRangeWrittenIsFoundForAnIdInIt()
        ' Uses OpenSession directly with canManageImporterGroups:=True, where OpenCatalogSession
        ' passes False as its second argument.
        _Host.OpenSession("ranges-1", canManageImporterGroups:=True)

        ' The write answers True; the midpoint (100 + 199) \ 2 = 149 finds the range 100-199, and
        ' 200, one past its end, finds none.
        Assert.Equal("True | 100-199 | none", _Host.MediaRangeRoundTrip("ranges-1", 100, 199))
    End Sub

    <Fact>
    Public Sub AnExternalReferenceSetOnAnItemFindsItsId()
        _Host.OpenCatalogSession("refs-1")

        ' Setting the reference answers True, reading it finds item 71, and reading it again while
        ' ignoring 71 finds nothing.
        Assert.Equal("True | 71 | none but the ignored", _Host.ExternalReferenceRoundTrip("refs-1", 71, "ISRC-GB-0001"))
    End Sub

End Class

''' <summary>Part005MediaHost's program and sessions, with the calls of the media catalog pieces.</summary>
Public Class Part005MediaCatalogHost
    Inherits Part005MediaHost

    Private Shared Function Hub(connectionId As String) As ConnectionSr
        ' A new ConnectionSr is made for every call, with only the connection id in its caller
        ' context, so nothing is carried on the hub object between calls; the session is the one
        ' RemoteConnectionManager holds under that same id.
        Return New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}
    End Function

    ''' <summary>Opens the session as Part005MediaHost does, for the user (the administrator unless named).</summary>
    Public Sub OpenCatalogSession(connectionId As String, Optional loginName As String = "presenter")
        ' False is passed as OpenSession's second argument; MediaRangeRoundTrip names
        ' canManageImporterGroups:=True when it needs the other value.
        OpenSession(connectionId, False, loginName)
    End Sub

    Private Shared Sub WriteItem(mediaId As Integer, title As String, itemType As MyriadItemTypes, Optional length As TimeSpan = Nothing)
        ' Items are written straight to the engine's database rather than through a hub, so they
        ' exist whatever the session's user may do. When no length is given, the TimeSpan defaults
        ' to zero.
        RemoteEditEngine.Current.InternalMyriadDatabase.Media.WriteItem(New MediaItem With {.MediaId = mediaId, .ItemTitle = title, .ItemType = itemType, .MediaLength = New MediaLength With {.Length = length}},
                                                                        MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
    End Sub

    ''' <summary>Gives the session the database as the program opens it, with a data folder of its own (the shared jumps' folder is under it).</summary>
    Private Shared Sub UseDatabaseWithFolders(connectionId As String)
        ' Only the Data location is set, to a fresh folder under the temp path whose name is made
        ' unique by a GUID; the other two constructor arguments are Nothing.
        Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass With {.Data = Path.Combine(Path.GetTempPath(), "Part005Data-" & Guid.NewGuid.ToString("N"))}, Nothing)
        ' Opens the same database name the engine uses, so this object sees the same data with
        ' different file locations; Wait blocks until the open finishes.
        database.OpenDatabaseAsync(RemoteEditEngine.Current.InternalMyriadDatabase.DatabaseName, "", New OpenDatabaseParams(True, False)).Wait()
        ' Replacing the session's database makes later hub calls for this connection use these
        ' folders.
        RemoteConnectionManager.GetFromSessionId(connectionId).MyriadDatabase = database
    End Sub

    Private Shared Function NewPacket(connectionId As String, name As String) As Integer
        ' The first Result waits for the task and the second takes the new packet's reference from
        ' the answer; no Success check is made.
        Return Hub(connectionId).WriteMediaPacketInfo(New MediaPacketInfo With {.PacketName = name, .StationId = 1}).Result.Result
    End Function

    Public Function PacketRoundTrip(connectionId As String, mediaId As Integer, packetName As String) As String
        WriteItem(mediaId, "Sun Song", MyriadItemTypes.Song)
        Dim reference = NewPacket(connectionId, packetName)
        ' The first argument is -1 here, where AddToNewPacket passes 1.
        Dim added = Hub(connectionId).AddItemToMediaPacket(-1, New MediaPacketItem With {.PacketReference = reference, .MediaId = mediaId}).Result
        If Not added.Success Then Return "add failed: " & added.FailOrExceptionMessage
        ' The play target and count are set by a separate call after the add, so the read below
        ' checks that both changes reached the same packet item.
        Hub(connectionId).UpdateMediaPacketItemPlayTargetAndCount(New MediaPacketItem With {.PacketReference = reference, .MediaId = mediaId, .PlayTarget = 3, .PlayCount = 1}).Wait()
        Dim packet = Hub(connectionId).ReadMediaPacket(reference).Result.Result
        ' Single throws unless the packet holds exactly one item.
        Dim item = packet.Items.Single
        Dim forItem = Hub(connectionId).ReadMediaPacketsForItem(-1, mediaId).Result.Result.Single
        Dim usedBy = Hub(connectionId).ReadMediaUsedByReport(mediaId).Result.Result.Single
        ' The removal is given the packet's Info as it was read back, not the reference alone.
        Hub(connectionId).RemoveItemFromMediaPacket(packet.Info, mediaId).Wait()
        Dim after = Hub(connectionId).ReadMediaPacket(reference).Result.Result
        Return $"{item.MediaId} target {item.PlayTarget} played {item.PlayCount} | {forItem.Packet.PacketName} | {usedBy.Caption} {usedBy.Value} | after removal {after.Items.Count}"
    End Function

    ''' <summary>The refusal's message and the packet's item count afterwards.</summary>
    Public Function AddToNewPacket(connectionId As String, mediaId As Integer, packetName As String) As String
        WriteItem(mediaId, "Snow Song", MyriadItemTypes.Song)
        ' The packet is made straight through the database so its creation does not depend on the
        ' "reporter" user; only the add goes through the hub.
        Dim reference = RemoteEditEngine.Current.InternalMyriadDatabase.Media.WriteMediaPacketInfoAsync(New MediaPacketInfo With {.PacketName = packetName, .StationId = 1}).Result.Result
        Dim added = Hub(connectionId).AddItemToMediaPacket(1, New MediaPacketItem With {.PacketReference = reference, .MediaId = mediaId}).Result
        Return $"{added.FailOrExceptionMessage} | items {Hub(connectionId).ReadMediaPacket(reference).Result.Result.Items.Count}"
    End Function

    Public Function FutureMoveRoundTrip(connectionId As String, mediaId As Integer, title As String) As String
        WriteItem(mediaId, title, MyriadItemTypes.Song)
        Dim due As New Date(2027, 1, 1, 6, 0, 0, DateTimeKind.Utc)
        ' The due time is a UTC date, and the station whose attributes apply is 1.
        Dim written = Hub(connectionId).WriteNewMediaItemFutureMove(New MediaItemFutureMove With {.MediaId = mediaId, .MoveDateUtc = due, .AttributesStationId = 1}).Result
        If Not written.Success Then Return "write failed: " & written.FailOrExceptionMessage
        ' Pending moves are counted with station -1 before completion and station 1 after it.
        Dim pendingBefore = Hub(connectionId).ReadPendingStationMediaItemFutureMoves(-1).Result.Result.Count
        Hub(connectionId).UpdateMediaItemFutureMoveStatus(written.Result, FutureMoveStatusEnum.Completed).Wait()
        Dim pendingAfter = Hub(connectionId).ReadPendingStationMediaItemFutureMoves(1).Result.Result.Count
        ' Single expects the item to have exactly one move; Nothing is passed as the second
        ' argument.
        Dim status = Hub(connectionId).ReadMediaItemFutureMoves(mediaId, Nothing).Result.Result.Single.Status
        Dim report = Hub(connectionId).RunMediaFutureMovesReport(New Reports.Media.MediaFutureMovesReport.MediaFutureMovesReportParams With {.StationId = 1}).Result.Result.Single
        Hub(connectionId).DeleteMediaItemFutureMove(written.Result).Wait()
        ' The count after the delete reads station 1's moves for the same due time.
        Dim left = Hub(connectionId).ReadStationMediaItemFutureMoves(1, due).Result.Result.Count
        Return $"pending {pendingBefore}, then {pendingAfter} | {status} | {report.Caption} | after delete {left}"
    End Function

    Public Function AdvertLinesRoundTrip(connectionId As String, mediaId As Integer) As String
        WriteItem(mediaId, "Car Dealer", MyriadItemTypes.Advert)
        ' One line is written for station 1 and one for station 2, so a read limited to station 1
        ' should give only one.
        Dim written = Hub(connectionId).WriteAdvertLines(mediaId, New List(Of AdvertLine) From {New AdvertLine With {.StationId = 1}, New AdvertLine With {.StationId = 2}}).Result
        ' The write's boolean Result is checked here rather than its Success.
        If Not written.Result Then Return "write failed: " & written.FailOrExceptionMessage
        Dim lines = Hub(connectionId).ReadAllAdvertLines(mediaId, 1).Result.Result
        ' ReadAdvertsParams is left at its defaults.
        Dim display = Hub(connectionId).ReadAdvertsDisplay(New ReadAdvertsParams).Result.Result
        Return $"lines at station 1: {lines.Count} | display {String.Join(",", display.Select(Function(a) a.MediaId))}"
    End Function

    ''' <summary>Writes advert lines for station 1 to the first item and for every station to the second; the adverts the hub reads for station 2 and for all, and the first as an advert of station 1 (with its item) and of station 2.</summary>
    Public Function AdvertsRoundTrip(connectionId As String, firstMediaId As Integer, secondMediaId As Integer) As String
        WriteItem(firstMediaId, "Car Dealer", MyriadItemTypes.Advert)
        WriteItem(secondMediaId, "Garden Centre", MyriadItemTypes.Advert)
        Hub(connectionId).WriteAdvertLines(firstMediaId, New List(Of AdvertLine) From {New AdvertLine With {.StationId = 1}}).Wait()
        Hub(connectionId).WriteAdvertLines(secondMediaId, New List(Of AdvertLine) From {New AdvertLine}).Wait()
        ' Each call of ids runs ReadAdverts again for the given station and joins the media ids in
        ' the order they come back.
        Dim ids = Function(stationId As Integer) String.Join(",", Hub(connectionId).ReadAdverts(New ReadAdvertsParams With {.StationId = stationId}).Result.Result.Select(Function(a) a.MediaId))
        Dim atStation1 = Hub(connectionId).ReadAdvert(firstMediaId, 1, True).Result.Result
        Dim atStation2 = Hub(connectionId).ReadAdvert(firstMediaId, 2, True).Result.Result
        ' The null-conditionals leave the id and title empty when station 1 finds no advert;
        ' station 2's result only reports whether one was found.
        Return $"station 2: {ids(2)} | all: {ids(-1)} | {firstMediaId} at station 1: {atStation1?.MediaId} {atStation1?.MediaItem?.ItemTitle} | {firstMediaId} at station 2: {If(atStation2 Is Nothing, "none", "found")}"
    End Function

    Public Function DeckRoundTrip(connectionId As String, mediaId As Integer, category As Integer) As String
        WriteItem(mediaId, "Deck Song", MyriadItemTypes.Song)
        ' Station 1, AddItemToDeckActionEnum.Add, and 0 as the last argument.
        Dim added = Hub(connectionId).AddMediaItemToDeck(mediaId, 1, category, MyriadMedia.AddItemToDeckActionEnum.Add, 0).Result
        If Not added.Result Then Return "add failed: " & added.FailOrExceptionMessage
        ' The deck is read by MediaItemTypes.Song, a different enum from the MyriadItemTypes used
        ' when writing the item.
        Dim deck = Hub(connectionId).ReadDeckItems(MediaItemTypes.Song, category, ReadDeckItemsOrderEnum.Natural).Result.Result
        ' Only Category attributes are counted, for station 1, and each count is written as "type
        ' number: count".
        Dim counts = Hub(connectionId).ReadStationsItemCountsByAttribute(1, New ReadStationsItemCountsByAttributesParams With {
            .AttributeTypes = New List(Of AttributeTypeInfo.AttributesTypeEnum) From {AttributeTypeInfo.AttributesTypeEnum.Category}}).Result.Result
        ' The integrity check is run for the Song deck.
        Dim integrity = Hub(connectionId).CheckDeckIntegrityAsync(MediaItemTypes.Song).Result.Result
        Return $"deck {String.Join(",", deck.Select(Function(d) d.Item.MediaId))} | {String.Join("; ", counts.Select(Function(c) $"{c.AttributeType} {c.AttributeNumber}: {c.ItemCount}"))} | integrity {integrity}"
    End Function

    Private Shared Function ReadDeck(connectionId As String, category As Integer) As List(Of MediaDeckItemExtended)
        ' Natural order is used after each step so that the positions just written decide the
        ' order read back.
        Return Hub(connectionId).ReadDeckItems(MediaItemTypes.Song, category, ReadDeckItemsOrderEnum.Natural).Result.Result
    End Function

    ''' <summary>
    ''' Adds the items to the deck, writes them places in the reverse order and a play count, squashes the deck,
    ''' shuffles it and clears the second item's play count, reading the deck back after each.
    ''' </summary>
    Public Function DeckPlacesRoundTrip(connectionId As String, category As Integer, ParamArray mediaIds As Integer()) As String
        For Each mediaId In mediaIds
            WriteItem(mediaId, $"Deck Song {mediaId}", MyriadItemTypes.Song)
            Hub(connectionId).AddMediaItemToDeck(mediaId, 1, category, MyriadMedia.AddItemToDeckActionEnum.Add, 0).Wait()
        Next
        Dim changes = ReadDeck(connectionId, category)
        ' Array.IndexOf finds each item's place in mediaIds, so the first id gets the highest
        ' position: (3 - 0) × 10 = 30, down to (3 - 2) × 10 = 10 for the last.
        changes.ForEach(Sub(d) d.Position = (mediaIds.Length - Array.IndexOf(mediaIds, d.MediaId)) * 10)
        ' Every item gets the same play count, so the Distinct in the result shows a single 5 when
        ' all were written.
        changes.ForEach(Sub(d) d.PlayCount = 5)
        ' The items as read are changed in place and sent back; Cast needs each element to be a
        ' Media.MediaDeckItem.
        Dim written = Hub(connectionId).WriteDeckItemSchedulingChanges(changes.Cast(Of Media.MediaDeckItem).ToList).Result
        If Not written.Result Then Return "write failed: " & written.FailOrExceptionMessage
        Dim afterWrite = ReadDeck(connectionId, category)
        ' Each step is followed by a fresh read, so the result reflects what was stored, not the
        ' objects held here.
        Dim squash = Hub(connectionId).SquashDeck(MediaItemTypes.Song, category).Result
        Dim squashed = ReadDeck(connectionId, category)
        Dim shuffleAnswer = Hub(connectionId).ShuffleDeckItems(MediaItemTypes.Song, category).Result
        ' The shuffle's Result is a list of pairs whose Item1 is a media id; the check below
        ' compares them with the squashed order and with the (MediaId, Position) pairs read back.
        Dim shuffle = shuffleAnswer.Result
        Dim shuffled = ReadDeck(connectionId, category)
        ' Clears the second id's play count (52 in the deck test), passing -1 as the first
        ' argument.
        Dim cleared = Hub(connectionId).ClearDeckItemPlayCount(-1, mediaIds(1), category).Result
        If Not cleared.Result Then Return "clear failed: " & cleared.FailOrExceptionMessage
        ' Success is shown for the write, the squash and the shuffle, and Distinct turns the three
        ' play counts into a single 5 when they all match.
        Return $"answered {written.Success},{squash.Success},{shuffleAnswer.Success} | written {String.Join(",", afterWrite.Select(Function(d) d.MediaId))} at {String.Join(",", afterWrite.Select(Function(d) d.Position))} played {String.Join(",", afterWrite.Select(Function(d) d.PlayCount).Distinct)} | " &
            $"squashed {String.Join(",", squashed.Select(Function(d) d.Position))} | " &
            $"shuffled into a new order read back {Not shuffle.Select(Function(t) t.Item1).SequenceEqual(squashed.Select(Function(d) d.MediaId)) AndAlso shuffle.SequenceEqual(shuffled.Select(Function(d) Tuple.Create(d.MediaId, d.Position)))} | " &
            $"cleared {mediaIds(1)}: {ReadDeck(connectionId, category).Single(Function(d) d.MediaId = mediaIds(1)).PlayCount}"
    End Function

    ''' <summary>The deck shuffle's answer: "Success failure text".</summary>
    Public Function ShuffleAnswer(connectionId As String, category As Integer) As String
        Dim shuffle = Hub(connectionId).ShuffleDeckItems(MediaItemTypes.Song, category).Result
        ' FailOrExceptionMessage is printed after Success even when the shuffle succeeds.
        Return $"{shuffle.Success} {shuffle.FailOrExceptionMessage}"
    End Function

    ''' <summary>Writes a play count for an item in the deck together with a change for one outside it, then clears the outsider's play count; answers each result and the deck item's play count.</summary>
    Public Function DeckRefusal(connectionId As String, category As Integer, inDeckId As Integer, outsideId As Integer) As String
        WriteItem(inDeckId, "In Deck", MyriadItemTypes.Song)
        WriteItem(outsideId, "Outside", MyriadItemTypes.Song)
        ' Only the first item is added to the deck; the second exists as an item but never joins
        ' the deck.
        Hub(connectionId).AddMediaItemToDeck(inDeckId, 1, category, MyriadMedia.AddItemToDeckActionEnum.Add, 0).Wait()
        Dim written = Hub(connectionId).WriteDeckItemSchedulingChanges(New List(Of Media.MediaDeckItem) From {
            New Media.MediaDeckItem With {.StationId = 1, .CategoryNumber = category, .MediaId = inDeckId, .PlayCount = 4},
            New Media.MediaDeckItem With {.StationId = 1, .CategoryNumber = category, .MediaId = outsideId, .PlayCount = 4}}).Result
        Dim cleared = Hub(connectionId).ClearDeckItemPlayCount(-1, outsideId, category).Result
        ' Single throws unless the deck holds exactly the one item added above.
        Return $"{written.Result} | played {ReadDeck(connectionId, category).Single.PlayCount} | {cleared.FailOrExceptionMessage}"
    End Function

    ''' <summary>Writes two items with the same title and artist (in other cases), one by another artist and one of another title; the report's groups.</summary>
    Public Function DuplicateMediaReport(connectionId As String) As String
        ' The lambda sets only the id, the title and one artist, leaving the item type at its
        ' default, and writes straight to the database.
        Dim write = Sub(mediaId As Integer, title As String, artist As String)
                        Dim item As New MediaItem With {.MediaId = mediaId, .ItemTitle = title}
                        item.Artists.Add(New ArtistInfo With {.ArtistName = artist})
                        RemoteEditEngine.Current.InternalMyriadDatabase.Media.WriteItem(item, MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
                    End Sub
        write(11, "Same Song", "The Band")
        write(12, "Same Song", "Other Band")
        ' Same title and artist as item 11 in other letter cases, so it can only group with 11 if
        ' the match ignores case.
        write(13, "SAME SONG", "the band")
        write(14, "Another Song", "The Band")
        Dim result = Hub(connectionId).RunDuplicateMediaReport(New Reports.DuplicateMediaReportParams With {.StationId = 1}).Result
        If Not result.Success Then Return "failed: " & result.FailOrExceptionMessage
        ' Each group's ids are joined with commas, and the groups are separated by " | ".
        Return String.Join(" | ", result.Result.Select(Function(g) String.Join(",", g.MediaIds)))
    End Function

    ''' <summary>
    ''' Writes a song and an advert into 12:00 and the song again into 13:00 of the station's log, plays of the song at 12:05
    ''' and of another song at 13:10, and a default clock assignment set giving 12:00 a clock; the five reports' lines from 12:00 to 13:59.
    ''' </summary>
    Public Function ScheduledLogReports(connectionId As String) As String
        Dim noon As New Date(2027, 3, 1, 12, 0, 0, DateTimeKind.Utc)
        Dim song As New MediaItem With {.MediaId = 21, .ItemTitle = "Song A", .ItemType = MyriadItemTypes.Song, .MediaLength = New MediaLength With {.Length = TimeSpan.FromMinutes(3)}}
        Dim advert As New MediaItem With {.MediaId = 22, .ItemTitle = "Ad", .ItemType = MyriadItemTypes.Advert, .MediaLength = New MediaLength With {.Length = TimeSpan.FromSeconds(30)}}
        ' Each tuple is (hour start, place in the hour, item); 100 and 200 put the song ahead of
        ' the advert within the noon hour.
        For Each entry In {(noon, 100, song), (noon, 200, advert), (noon.AddHours(1), 100, song)}
            Dim reference = Hub(connectionId).WriteNewLogItem(1, New LogItem With {.ItemSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(entry.Item1), entry.Item2), .MediaItem = entry.Item3}).Result
            ' A reference of 0 is treated as a failed write.
            If reference = 0 Then Return "log write failed"
        Next
        For Each play In {(noon.AddMinutes(5), song), (noon.AddMinutes(70), New MediaItem With {.MediaId = 23, .ItemTitle = "Extra"})}
            ' The plays go straight into the database's play log: the song 5 minutes after noon,
            ' and an item 23 "Extra" that is not in the log, 70 minutes after noon.
            RemoteEditEngine.Current.InternalMyriadDatabase.PlayLog.AddPlayLogAsync(New PlayLogItem(play.Item2) With {.StationId = 1, .StartDateTimeUtc = play.Item1}, True).Wait()
        Next
        ' The clock is passed as a JObject; its Result is the reference the assignment below
        ' points at.
        Dim clockReference = Hub(connectionId).WriteClock(Newtonsoft.Json.Linq.JObject.FromObject(New Schedule.Clock With {.ClockName = "Breakfast", .StationId = 1})).Result.Result
        Dim local = noon.ToLocalTime()
        Dim assignmentSet As New ClockAssignmentSet With {.StationId = 1, .SetName = "Week", .IsDefault = True}
        ' The assignment's day and hour come from noon converted to the machine's local time, not
        ' from the UTC value.
        assignmentSet.Assignments.Add(New ClockAssignment With {.DayOfWeek = local.DayOfWeek, .Hour = local.Hour, .ClockReference = clockReference})
        ' A returned 0 is treated as a failed write.
        If Hub(connectionId).WriteClockAssignmentSet(assignmentSet).Result.Result = 0 Then Return "assignment set write failed"

        ' The end is noon plus 119 minutes, so the range covers the 12:00 and 13:00 hours and
        ' nothing after 13:59.
        Dim range As New GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.ScheduledLogReportParams With {.StartDateTimeUtc = noon, .EndDateTimeUtc = noon.AddMinutes(119)}
        ' Turns a report's items into "Caption Value" joined by "; ", or the failure text.
        Dim lines = Function(result As ObjectResult(Of List(Of Reports.ReportItem))) If(result.Success, String.Join("; ", result.Result.Select(Function(l) $"{l.Caption} {l.Value}")), "failed: " & result.FailOrExceptionMessage)
        ' All five reports share the same range; the clock report is asked for station -1.
        Return String.Join(vbLf,
            "information: " & lines(Hub(connectionId).ReadScheduledLogHourInformationReport(range).Result),
            "summary: " & lines(Hub(connectionId).ReadScheduledLogSummaryReport(range).Result),
            "discrepancies: " & lines(Hub(connectionId).ReadScheduledLogDiscrepancyReport(range).Result),
            "item 21: " & lines(Hub(connectionId).ReadScheduledLogMediaItemReport(New GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.ReadScheduledLogMediaItemReportParams With {
                .MediaId = 21, .StartDateTimeUtc = range.StartDateTimeUtc, .EndDateTimeUtc = range.EndDateTimeUtc}).Result),
            "clocks: " & lines(Hub(connectionId).RunClockAssignmentsReport(New Reports.SchedulingReports.ClockAssignmentsReportParams With {
                .StationId = -1, .StartDateTimeUtc = range.StartDateTimeUtc, .EndDateTimeUtc = range.EndDateTimeUtc}).Result))
    End Function

    Public Function JumpsRoundTrip(connectionId As String) As String
        Dim user = RemoteConnectionManager.GetFromSessionId(connectionId).MyriadUser
        ' The user's media base directory is a fresh temp folder, so personal jumps written here
        ' start empty.
        user.Preferences.MediaItems.BaseDirectory = Path.Combine(Path.GetTempPath(), "Part005Jumps-" & Guid.NewGuid.ToString("N"))
        ' The shared jumps' folder comes from the session database's own data folder set here.
        UseDatabaseWithFolders(connectionId)
        Dim wroteShared = Hub(connectionId).WriteSharedMediaJumps(New List(Of GaldeLio.MyriadDatabaseCore6.MediaJumpItem) From {
            New GaldeLio.MyriadDatabaseCore6.MediaJumpItem With {.MediaId = 61, .Caption = "Top of hour"}, New GaldeLio.MyriadDatabaseCore6.MediaJumpItem With {.MediaId = 0, .Caption = "no item"}}).Result
        Dim wrotePersonal = Hub(connectionId).WritePersonalMediaJumps(New List(Of GaldeLio.MyriadDatabaseCore6.MediaJumpItem) From {
            New GaldeLio.MyriadDatabaseCore6.MediaJumpItem With {.MediaId = 62, .Caption = "My intro"}}).Result
        ' Both writes' boolean Results must be True before anything is read back.
        If Not wroteShared.Result OrElse Not wrotePersonal.Result Then Return $"write failed: {wroteShared.FailOrExceptionMessage} {wrotePersonal.FailOrExceptionMessage}"
        Dim sharedJumps = Hub(connectionId).ReadSharedMediaJumps().Result.Result
        Dim personalJumps = Hub(connectionId).ReadPersonalMediaJumps().Result.Result
        Return $"shared {String.Join(";", sharedJumps.Select(Function(j) $"{j.MediaId} {j.Caption}"))} | personal {String.Join(";", personalJumps.Select(Function(j) $"{j.MediaId} {j.Caption}"))}"
    End Function

    Public Function ParseCueSheet(connectionId As String, sheet As String) As String
        Dim result = Hub(connectionId).ParseCueFileContents(New ParseCueFileParams With {.FileContents = sheet}).Result
        If Not result.Success Then Return "failed: " & result.FailOrExceptionMessage
        ' Each track becomes "artist - title @ start" with the start's default TimeSpan
        ' formatting.
        Return String.Join("; ", result.Result.Select(Function(t) $"{t.Artist} - {t.Title} @ {t.Start}"))
    End Function

    Public Function Statistics(connectionId As String) As String
        WriteItem(81, "Hit", MyriadItemTypes.Song, TimeSpan.FromMinutes(3))
        WriteItem(82, "Sale", MyriadItemTypes.Advert, TimeSpan.FromSeconds(30))
        ' ReadMediaStatistics and the advanced statistics get True, the total duration False.
        Dim counted = Hub(connectionId).ReadMediaStatistics(True).Result.Result
        Dim length = Hub(connectionId).ReadMediaTotalDuration(False).Result.Result
        Dim report = Hub(connectionId).ReadAdvancedMediaStatistics(True).Result.Result
        ' The total duration is printed with TimeSpan's default formatting, so 3:00 plus 0:30
        ' shows as 00:03:30.
        Return $"items {counted.TotalItems}, {length} long | {String.Join("; ", report.Select(Function(r) $"{r.Caption} {r.Value}"))}"
    End Function

    ''' <summary>Puts an advert and a song into an hour of the session's station log; what the hub's two advert reports find.</summary>
    Public Function LogAdvertReports(connectionId As String, advertId As Integer, songId As Integer) As String
        ' The session's station log; a session without one gives a message instead of an
        ' exception.
        Dim log = RemoteConnectionManager.GetFromSessionId(connectionId).Log
        If log Is Nothing Then Return "no station log"
        Dim sequenceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(New Date(2027, 3, 1, 12, 0, 0, DateTimeKind.Utc))
        ' The log items are written straight to the station log with item objects that carry only
        ' an id and a type, not through a hub call.
        log.WriteNewItem(New LogItem With {.ItemSequence = New LogItemSequence(sequenceBase, 100), .MediaItem = New MediaItem With {.MediaId = advertId, .ItemType = MyriadItemTypes.Advert}}, True)
        log.WriteNewItem(New LogItem With {.ItemSequence = New LogItemSequence(sequenceBase, 200), .MediaItem = New MediaItem With {.MediaId = songId, .ItemType = MyriadItemTypes.Song}}, True)
        ' Station -1, default advert parameters, and the Breaks kind of information.
        Dim breaks = Hub(connectionId).ReadLogAdvertBreaksInformation(-1, New ReadAdvertsParams, GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr.LogAdvertBreaksInformationEnum.Breaks).Result
        If Not breaks.Success Then Return "failed: " & breaks.FailOrExceptionMessage
        ' Nothing and an uncancellable token are passed.
        Dim days = Hub(connectionId).ReadLogAdvertSchedulingAchievedInformation(-1, New ReadAdvertsParams, Nothing, Threading.CancellationToken.None).Result.Result
        Return $"adverts {String.Join(",", breaks.Result.Adverts.Select(Function(i) i.MediaItem.MediaId))} | days {days.Count} with {String.Join(",", days.Select(Function(d) d.AdvertsScheduled))}"
    End Function

    ''' <summary>Writes a report file into the import wizard's log folder and reads it through the hub by a name with another folder in front (the file is removed after).</summary>
    Public Function ReadImportReport(connectionId As String, text As String) As String
        ' The session gets a database of its own so the log folder read below belongs to it.
        UseDatabaseWithFolders(connectionId)
        ' The log folder is read from the database UseDatabaseWithFolders just put in place, and
        ' ImportWizard is appended to it.
        Dim folder = Path.Combine(RemoteConnectionManager.GetFromSessionId(connectionId).MyriadDatabase.FileLocations.Logs, "ImportWizard")
        Dim name = $"Part005Import-{Guid.NewGuid:N}.txt"
        ' CreateDirectory does nothing if the folder already exists.
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, name), text)
        Try
            ' The name has "../elsewhere/" in front; the file exists only in the ImportWizard
            ' folder, so returning its text shows the hub used only the file name.
            Dim result = Hub(connectionId).GetMediaImportReportFile(-1, "../elsewhere/" & name).Result
            Return If(result.Success, result.Result, "failed: " & result.FailOrExceptionMessage)
        Finally
            ' The file is deleted in Finally, so it goes even when the hub call throws.
            File.Delete(Path.Combine(folder, name))
        End Try
    End Function

    ''' <summary>The group's name and members after both artists are added and the first is removed.</summary>
    Public Function ArtistGroupRoundTrip(connectionId As String, name As String, firstArtistId As Integer, secondArtistId As Integer) As String
        ' The group's id comes from the write's Result and is used for the adds, the removal and
        ' the read below.
        Dim groupId = Hub(connectionId).WriteArtistGroup(New ArtistGroupInfo With {.Name = name}, MyriadMedia.WriteArtistGroupFlags.None).Result.Result
        Hub(connectionId).AddArtistToArtistGroup(groupId, firstArtistId, MyriadMedia.WriteArtistGroupFlags.None).Wait()
        Hub(connectionId).AddArtistToArtistGroup(groupId, secondArtistId, MyriadMedia.WriteArtistGroupFlags.None).Wait()
        Dim removed = Hub(connectionId).RemoveArtistFromArtistGroup(groupId, firstArtistId, MyriadMedia.WriteArtistGroupFlags.None).Result
        ' The removal's boolean Result is checked; the two adds are not.
        If Not removed.Result Then Return "remove failed: " & removed.FailOrExceptionMessage
        ' The arguments False and True are passed, and Single picks out the group just written by
        ' its id.
        Dim group = Hub(connectionId).ReadAllArtistGroups(False, True).Result.Result.Single(Function(g) g.ArtistGroupId = groupId)
        Return $"{group.Name}: {String.Join(",", group.ArtistIds)}"
    End Function

    ''' <summary>The refusal of a media pack install by task (the user may not import packs).</summary>
    Public Function InstallMediaPack(connectionId As String, url As String) As String
        ' The arguments are 1, the address, 1 and 0; on failure only the message is returned.
        Dim result = Hub(connectionId).InstallMediaPackFromURLByTask(1, url, 1, 0).Result
        Return If(result.Success, "started", result.FailOrExceptionMessage)
    End Function

    ''' <summary>Writes an item with an image at the location; the image's file name as the hub's two image reads give it, then its location as the item keeps it.</summary>
    Public Function ImagesRoundTrip(connectionId As String, mediaId As Integer, location As String) As String
        Dim item As New MediaItem With {.MediaId = mediaId, .ItemTitle = "Cover Song"}
        ' The item carries a single image whose Location is the full path.
        item.ImageLocations.Add(New MediaImage With {.Location = location})
        RemoteEditEngine.Current.InternalMyriadDatabase.Media.WriteItem(item, MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
        ' These two reads are used without waiting on a task; both answers must succeed before any
        ' location is read.
        Dim all = Hub(connectionId).ReadMediaImagesInfo(mediaId, False)
        ' Asks for image 1 of the item.
        Dim first = Hub(connectionId).ReadMediaImageInfo(mediaId, 1)
        If Not all.Success OrElse Not first.Success Then Return $"failed: {all.FailOrExceptionMessage} {first.FailOrExceptionMessage}"
        ' ReadItem with True is read straight from the database, and Single expects the item to
        ' keep exactly one image.
        Return $"{String.Join(",", all.Result.Select(Function(i) i.Location))} | {first.Result.Location} | {RemoteEditEngine.Current.InternalMyriadDatabase.Media.ReadItem(mediaId, True).ImageLocations.Single.Location}"
    End Function

    ''' <summary>Writes one media range through the hub; answers the write's result, the range the hub finds for an id in it, and for an id past it.</summary>
    Public Function MediaRangeRoundTrip(connectionId As String, startId As Integer, endId As Integer) As String
        Dim written = Hub(connectionId).WriteMediaRanges(New List(Of MediaRange) From {New MediaRange With {.StartId = startId, .EndId = endId}}).Result
        ' The write's boolean Result must be True.
        If Not written.Result Then Return "write failed: " & written.FailOrExceptionMessage
        ' Integer division gives the midpoint: (100 + 199) \ 2 = 149.
        Dim inside = Hub(connectionId).ReadMediaRangeForId((startId + endId) \ 2).Result
        Dim past = Hub(connectionId).ReadMediaRangeForId(endId + 1).Result
        ' The null-conditionals leave both ends empty if no range is found.
        Return $"{written.Result} | {inside?.StartId}-{inside?.EndId} | {If(past Is Nothing, "none", "found")}"
    End Function

    Public Function ExternalReferenceRoundTrip(connectionId As String, mediaId As Integer, reference As String) As String
        WriteItem(mediaId, "Licensed Song", MyriadItemTypes.Song)
        ' wasSet.Result is printed as is, so the expected "True" comes from this answer.
        Dim wasSet = Hub(connectionId).SetMediaItemExternalReferenceAsync(mediaId, reference).Result
        Dim found = Hub(connectionId).ReadMediaIdsByExternalReferenceAsync(reference, Nothing).Result.Result
        ' Passing the item's own id as the second argument asks for other items with the same
        ' reference, so none are expected.
        Dim ignoring = Hub(connectionId).ReadMediaIdsByExternalReferenceAsync(reference, mediaId).Result.Result
        Return $"{wasSet.Result} | {String.Join(",", found)} | {If(ignoring.Count = 0, "none but the ignored", String.Join(",", ignoring))}"
    End Function

End Class
