Imports System.IO
Imports System.Net
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Serverd
Imports Xunit

''' <summary>
''' Part 005's media library and importer groups through its hub, as a signed-in session calls them:
''' the program's Application and engine in an application domain of their own (WPF allows one
''' Application per process), an administrator made through the Web API signed in as the hub's login
''' signs one in once the directory has checked the password, and the session given the station that
''' OpenStation gives it once the station enabler check has passed.
''' </summary>
Public Class Part005MediaTests
    Implements IDisposable

    ''' <summary>
    ''' The separate application domain that holds the program's Application, engine and directory
    ''' for this test. xUnit makes a new instance of the test class for each test, so each test gets
    ''' a fresh domain, and the engine's static state never carries from one test to the next.
    ''' </summary>
    Private ReadOnly _Domain As AppDomain
    ''' <summary>
    ''' A proxy to the host object in the test's own domain. Each call crosses the domain boundary,
    ''' which is why the host methods take and return only strings, numbers, dates and arrays.
    ''' </summary>
    Private ReadOnly _Host As Part005MediaHost

    Public Sub New()
        ' The domain's name ends in a new Guid, so no two domains share a name. Its
        ' ApplicationBase is this domain's base folder, so the test assembly and the program's
        ' assemblies load from the same place.
        _Domain = AppDomain.CreateDomain("part005-media-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        ' The host is made inside the new domain. Because Part005MediaHost inherits
        ' MarshalByRefObject, what comes back is a proxy rather than a copy, and its constructor
        ' runs there.
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part005MediaHost).Assembly.FullName, GetType(Part005MediaHost).FullName), Part005MediaHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unloading the domain drops its Application, its engine and the RemoteEditEngine.Current
        ' static with it. Files written under the temp path are left in place.
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub AMediaItemWrittenThroughTheHubIsFoundBySearchAndReadBack()
        ' The administrator session. The station is given no importer-group management, which
        ' these media calls do not need.
        _Host.OpenSession("media-1", canManageImporterGroups:=False)

        ' The hub's write answers its Result as "True".
        Assert.Equal("True", _Host.WriteMediaItem("media-1", 4711, "Morning Jingle"))
        ' The search is given the title in lower case and still finds item 4711. A title that is
        ' never written finds no ids.
        Assert.Equal("4711", _Host.SearchByTitle("media-1", "morning jingle"))
        Assert.Equal("", _Host.SearchByTitle("media-1", "Evening Jingle"))
        Assert.Equal("4711 Morning Jingle", _Host.ReadMediaItems("media-1", 4711))
    End Sub

    <Fact>
    Public Sub AMediaItemsAttributeSentToTheHubAsJsonIsReadBackThroughTheMediaWebApi()
        _Host.OpenSession("media-2", canManageImporterGroups:=False)

        ' Passing an attribute number above zero makes WriteMediaItem add an attribute at station
        ' 1 before the JSON round trip.
        Assert.Equal("True", _Host.WriteMediaItem("media-2", 4712, "Drive Jingle", AttributeTypeInfo.AttributesTypeEnum.AttGender, 2))
        Dim read = _Host.Send("Media/ReadUpdatableMediaItem?mediaId=4712")
        Assert.StartsWith("200 ", read)
        ' The first four characters of the answer are the "200 " status prefix that Send puts in
        ' front of the body. Single() asserts that exactly one station's attributes come back.
        Dim station = Newtonsoft.Json.Linq.JObject.Parse(read.Substring(4))("Result")("PerStationAttributes").Single()
        ' The station id 1 and the number 2 are those WriteMediaItem stored. The type is read back
        ' by its enum name.
        Assert.Equal("1 AttGender 2", $"{station("StationId")} {station("Attributes").Single()("Type")} {station("Attributes").Single()("Number")}")
    End Sub

    <Fact>
    Public Sub AMassChangeIsRefusedToAUserInNoSecurityGroup()
        ' "reporter" is the contact the host's constructor wrote with no security group, so the
        ' directory grants it nothing.
        _Host.OpenSession("mass-1", canManageImporterGroups:=False, loginName:="reporter")

        ' The hub's refusal comes back as "refused: " followed by its message. It is given ids 5
        ' and 500, which were never written.
        Dim refused = _Host.MassChange("mass-1", 5, 500)
        Assert.StartsWith("refused", refused)
        Assert.Contains("No permissions to mass change any of these items", refused)
    End Sub

    <Fact>
    Public Sub ThePreMassChangeCheckPassesTheAdministratorForItemsItWrote()
        _Host.OpenSession("mass-2", canManageImporterGroups:=False)
        ' Ids 5 and 50000 both fall in ranges the administrator's own writes create, and the check
        ' that follows is asked about exactly these two.
        _Host.WriteMediaItem("mass-2", 5, "Station Ident")
        _Host.WriteMediaItem("mass-2", 50000, "Night Bed")

        Assert.Equal("True", _Host.PreMassChangeCheck("mass-2", 5, 50000))
    End Sub

    <Fact>
    Public Sub ClosingTheNewsDatabaseThroughTheHubLeavesTheSessionWithoutOne()
        _Host.OpenSession("news-1", canManageImporterGroups:=False)

        ' The host gives the session a news database before closing it, so the "False" at the end
        ' shows that the hub's close cleared the connection's reference.
        Assert.Equal("True, news database open: False", _Host.CloseNewsDatabase("news-1"))
    End Sub

    <Fact>
    Public Sub StartAndStopOfAnImporterGroupReachTheAutoImportersWebApi()
        ' Importer-group management is granted here, so the group can be written through the hub
        ' and then started.
        _Host.OpenSession("groups-1", canManageImporterGroups:=True)
        ' The group's reference, which the fake API must see in the query of each request.
        Dim reference = _Host.WriteImporterGroupAndRegisterTheAutoImporter("groups-1", "Songs", throughHub:=True)

        Using autoImporter As New FakeAutoImporterApi
            ' The port must be set before the start call, because the hub's call goes to whatever
            ' port the shared setting holds at that moment.
            _Host.PointAtTheAutoImportersPort(autoImporter.Port)
            Assert.Equal("True", _Host.StartImporterGroup("groups-1", reference))
            Assert.Equal("True", _Host.StopImporterGroup("groups-1", reference))

            ' Both requests are recorded in the order they arrive. Each is a POST to the
            ' auto-importer's v6 path with the group's reference.
            Assert.Equal({$"POST /BrMyriadAutoImporter/v6/api/AutoImporter/StartImporterGroup?reference={reference}",
                          $"POST /BrMyriadAutoImporter/v6/api/AutoImporter/StopImporterGroup?reference={reference}"}, autoImporter.Requests.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub StartingAnImporterGroupIsRefusedOnAStationWithoutImporterGroupManagement()
        ' Without Anywhere Plus in the enabler, the session's station lacks importer-group
        ' management.
        _Host.OpenSession("groups-2", canManageImporterGroups:=False)
        ' The group is written straight to the database, so it exists even though this session may
        ' not manage groups through the hub.
        Dim reference = _Host.WriteImporterGroupAndRegisterTheAutoImporter("groups-2", "News", throughHub:=False)

        Using autoImporter As New FakeAutoImporterApi
            _Host.PointAtTheAutoImportersPort(autoImporter.Port)
            Dim refused = _Host.StartImporterGroup("groups-2", reference)

            Assert.StartsWith("False ", refused)
            Assert.Contains("Station not enabled for remote auto importer management", refused)
            ' No request reached the fake API, so the refusal happens before the hub calls the
            ' auto-importer.
            Assert.Empty(autoImporter.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub TheMediaWebApiCountsTheItemsOfTheServersDatabase()
        ' The item goes straight into the server's internal database, with no session involved.
        _Host.WriteMediaItemToTheServersDatabase(12, "Station Ident")

        Dim answer = _Host.Send("Media/ReadMediaStatistics?fullDetails=false")

        Assert.StartsWith("200 ", answer)
        ' TotalItems is 1 because this domain's database holds only the one item just written.
        Assert.Equal(1, Newtonsoft.Json.Linq.JObject.Parse(answer.Substring(4)).Value(Of Integer)("TotalItems"))
    End Sub

    <Fact>
    Public Sub AStagedFileImportedIntoAMediaItemIsReadBackWithItsAudioAndOneOutsideTheStagingFolderIsRefused()
        _Host.OpenSession("import-1", canManageImporterGroups:=False)
        ' The returned text is the staged file's whole content. It is read back below through the
        ' download.
        Dim staged = _Host.StageFile("import-1", "Drive Time Bed.wav")

        ' The imported item takes its title from the file name without its extension.
        Assert.Equal("301 Drive Time Bed", _Host.ImportStagedFile("import-1", "Drive Time Bed.wav", 301))
        Assert.Equal("301 Drive Time Bed", _Host.ReadMediaItems("import-1", 301))
        ' Importing moves the file out of the staging folder rather than copying it.
        Assert.False(_Host.StagedFileKept("import-1", "Drive Time Bed.wav"), "the staged file was not moved")
        ' The audio is downloaded as stored, so the body is exactly the staged text.
        Assert.Equal("200 " & staged, _Host.Send("Media/DownloadMediaFile?sessionId=import-1&mediaId=301&filePart=Audio&format=seFileThis"))
        ' The path climbs out of this session's staging subfolder into another session's, and the
        ' import refuses it before any file is touched.
        Assert.Equal("failed: Invalid staged file name", _Host.ImportStagedFile("import-1", Path.Combine("..", "import-2", "Other.wav"), 302))
    End Sub

    <Fact>
    Public Sub NormalisingAnItemWritesTheGainToItsRangesLevelAndWithPermanentProcessingRewritesItsFile()
        _Host.OpenSession("normalise-1", canManageImporterGroups:=True)
        ' Every id in 1 through 999999 is normalised to a peak of -1 dB.
        _Host.WriteMediaRangeNormalisedToPeak("normalise-1", -1)
        ' MakeWav(0.5) peaks at half of full scale, which is 20·log10(0.5) ≈ -6.02 dB, so reaching
        ' -1 dB takes a gain of about 5 dB.
        _Host.WriteMediaItemWithAudio("normalise-1", 311, Part005MediaHost.MakeWav(0.5))
        _Host.WriteMediaItemWithAudio("normalise-1", 312, Part005MediaHost.MakeWav(0.5))

        Assert.Equal("True", _Host.NormaliseMediaItem("normalise-1", 311))
        ' The setting is turned on between the two normalisations. Item 311 therefore only gets
        ' its gain recorded in its levels, while item 312's file is rewritten.
        _Host.ProcessMediaPermanentlyDuringImport("normalise-1")
        Assert.Equal("True", _Host.NormaliseMediaItem("normalise-1", 312))

        ' The rewritten file's measured peak equals -1 to one decimal place (the third argument is
        ' a count of decimal places).
        Assert.Equal(-1.0, _Host.AudioPeakdB(312), 1)
        ' Item 311's file was left alone: a gain of 5 dB is recorded, and its measured levels stay
        ' at the -6 dB of the source.
        Assert.Equal("gain 5, peak -6, left -6, right -6", _Host.ReadLevels("normalise-1", 311))
    End Sub

    <Fact>
    Public Sub NormalisingAnItemWhoseFileIsNotAudioIsRefused()
        _Host.OpenSession("normalise-2", canManageImporterGroups:=True)
        _Host.WriteMediaRangeNormalisedToPeak("normalise-2", -1)
        ' The item's file holds plain ASCII text, so its bytes do not start as a WAVE file.
        _Host.WriteMediaItemWithAudio("normalise-2", 313, Text.Encoding.ASCII.GetBytes("not audio"))

        Assert.StartsWith("False Not a WAVE file", _Host.NormaliseMediaItem("normalise-2", 313))
    End Sub

    <Fact>
    Public Sub NormalisingAnUnknownItemAnswersThatItCouldNotBeRead()
        _Host.OpenSession("normalise-3", canManageImporterGroups:=True)

        ' Item 399 is never written in this domain.
        Assert.Equal("False Failed to read media item", _Host.NormaliseMediaItem("normalise-3", 399))
    End Sub

    <Fact>
    Public Sub AStagedImageImportedIntoAMediaItemIsReadBackAsItsImage()
        _Host.OpenSession("image-1", canManageImporterGroups:=False)
        _Host.WriteMediaItem("image-1", 321, "Cover Song")
        Dim staged = _Host.StageFile("image-1", "Cover.jpg")

        ' The answered location is the item id padded to six digits followed by "-1.jpg". It is
        ' followed by the staged text, read back as the item's main image.
        Assert.Equal("000321-1.jpg " & staged, _Host.ImportStagedImage("image-1", "Cover.jpg", 321))
    End Sub

    <Fact>
    Public Sub AnItemReadOrFoundByAClientCanThenBeNormalisedAndItsImageRead()
        _Host.OpenSession("copies-1", canManageImporterGroups:=True)
        _Host.WriteMediaRangeNormalisedToPeak("copies-1", -1)
        _Host.WriteMediaItemWithAudio("copies-1", 331, Part005MediaHost.MakeWav(0.5))
        Dim staged = _Host.StageFile("copies-1", "Cover.jpg")
        _Host.ImportStagedImage("copies-1", "Cover.jpg", 331)

        ' "Bed 331" is the title that WriteMediaItemWithAudio gives item 331.
        Assert.Equal("331 Bed 331", _Host.ReadMediaItems("copies-1", 331))
        Assert.Equal("331", _Host.SearchByTitle("copies-1", "Bed 331"))
        ' Normalisation finds item 331 in the range written above, and the item read and found
        ' just before is normalised without error.
        Assert.Equal("True", _Host.NormaliseMediaItem("copies-1", 331))
        Assert.Equal(staged, _Host.ReadMediaImage("copies-1", 331))
    End Sub

    <Fact>
    Public Sub AStagedAudioFileImportedIntoAMediaItemCanBeNormalised()
        _Host.OpenSession("import-3", canManageImporterGroups:=True)
        _Host.WriteMediaRangeNormalisedToPeak("import-3", -1)
        ' The staged file holds real WAV bytes, unlike the few text bytes StageFile writes when
        ' given no content.
        _Host.StageFile("import-3", "Jingle.wav", Part005MediaHost.MakeWav(0.5))

        ' The item is named after the staged file, without its extension.
        Assert.Equal("341 Jingle", _Host.ImportStagedFile("import-3", "Jingle.wav", 341))
        Assert.Equal("True", _Host.NormaliseMediaItem("import-3", 341))
    End Sub

    <Fact>
    Public Sub AUserInNoSecurityGroupMayNeitherNormaliseNorCopyAnItemWhichTheAdministratorMayCopy()
        _Host.OpenSession("rights-1", canManageImporterGroups:=False)
        ' Two sessions share this one domain: the administrator on "rights-1" and the ungranted
        ' reporter on "rights-2".
        _Host.OpenSession("rights-2", canManageImporterGroups:=False, loginName:="reporter")
        _Host.WriteMediaItem("rights-1", 351, "Sweeper")

        ' The refusal text begins "False No permissions" for the reporter, even though the item
        ' exists.
        Assert.StartsWith("False No permissions", _Host.NormaliseMediaItem("rights-2", 351))
        Assert.StartsWith("False No permissions", _Host.CopyMediaItem("rights-2", 351, 352))
        ' The same copy succeeds for the administrator, so the earlier refusal came from the
        ' user's rights and not from the item.
        Assert.Equal("True", _Host.CopyMediaItem("rights-1", 351, 352))
    End Sub

    <Fact>
    Public Sub AStagedFileImportedByTaskIsReadBackOnceTheTaskEndsAndLeavesTheStagingFolder()
        _Host.OpenSession("import-1", canManageImporterGroups:=False)
        _Host.StageFile("import-1", "News Sting.wav")

        ' The task ends Completed, and the staged file has been moved out of the staging folder.
        Assert.Equal("Completed, staged file kept: False", _Host.ImportStagedFileByTask("import-1", "News Sting.wav", 303))
        Assert.Equal("303 News Sting", _Host.ReadMediaItems("import-1", 303))
    End Sub

    <Fact>
    Public Sub AnImportSummaryPlacesNewItemsOnFreeIdsAndSkipsThoseTheLibraryHolds()
        _Host.OpenSession("summary-1", canManageImporterGroups:=False)
        ' Id 40 is taken, so the destination summary below must skip it.
        _Host.WriteMediaItem("summary-1", 40, "Held Song")
        _Host.StageFile("summary-1", "Staged Song.mp3")

        ' The preview counts one new item for the staged file and shows 0 as its media id.
        Assert.Equal("1 items: 1 new, 0 updated, 0 skipped; Staged Song 0 Create", _Host.ImportItemsSummary("summary-1", "Staged Song.mp3"))
        ' A path that climbs into another session's staging folder is refused.
        Assert.StartsWith("failed: ", _Host.ImportItemsSummary("summary-1", Path.Combine("..", "summary-2", "Staged Song.mp3")))
        ' With the start id at 40 and 40 already held, the held item is skipped and the new one
        ' takes 41, the next free id.
        Assert.Equal("2 items: 1 new, 0 updated, 1 skipped; Held Song 40 Skip, New Song 41 Create", _Host.DestinationSummary("summary-1", startMediaId:=40))
    End Sub

    <Fact>
    Public Sub TheImportReportsOfTheStationAreListedNewestFirst()
        _Host.OpenSession("reports-1", canManageImporterGroups:=False)

        ' Only names carrying "_3_" belong to station 3, so "c_13_x" is left out. b was written
        ' after a, so it is listed first.
        Assert.Equal("Imported Media b_3_x.html,Imported Media a_3_x.html", _Host.ImportReportFilenames("reports-1", 3, "Imported Media a_3_x.html", "Imported Media b_3_x.html", "Imported Media c_13_x.html"))
    End Sub

    ' The upload itself then records the transfer through the engine's WPF dispatcher (InvokeAsync),
    ' which Mono's WindowsBase lacks, so it runs on Windows only; the check before it runs here.
    <Fact>
    Public Sub ASessionListUploadToTheMediaWebApiAskingForNeitherSongsNorLinksIsRefused()
        _Host.OpenSession("upload-1", canManageImporterGroups:=False)

        ' The posted file asks to import neither songs nor links.
        Dim answer = _Host.UploadImportSessionListFile("upload-1", "Uploaded Song.mp3", importSongs:=False, importLinks:=False)

        Assert.StartsWith("200 ", answer)
        ' The refusal still comes back with status 200; the reason is in the FailMessage of the
        ' body.
        Assert.Equal("Nothing to import", Newtonsoft.Json.Linq.JObject.Parse(answer.Substring(4)).Value(Of String)("FailMessage"))
    End Sub

    <Fact>
    Public Sub AnItemUpdatedThroughTheMediaWebApiIsReadBackAsAnUpdatableItem()
        ' The item is written straight to the server's database, so the Web API can find it
        ' without a session.
        _Host.WriteMediaItemToTheServersDatabase(21, "Old Title")

        ' The PATCH sets a new title, a text colour, and one attribute at station 1 with type 2
        ' and number 3.
        Dim updated = _Host.Send("Media/UpdateMediaItem?mediaId=21", "PATCH", "{""ItemTitle"":""New Title"",""TextColor"":""#FFFF0000"",""PerStationAttributes"":[{""StationId"":1,""Attributes"":[{""Type"":2,""Number"":3}]}]}")
        Dim read = _Host.Send("Media/ReadUpdatableMediaItem?mediaId=21")

        Assert.StartsWith("200 ", updated)
        Assert.StartsWith("200 ", read)
        Dim item = Newtonsoft.Json.Linq.JObject.Parse(read.Substring(4))("Result")
        Assert.Equal("New Title", item.Value(Of String)("ItemTitle"))
        Assert.Equal("#FFFF0000", item.Value(Of String)("TextColor"))
        Dim attribute = item("PerStationAttributes").Single()("Attributes").Single()
        ' The attribute type, sent as the number 2, comes back by its enum name, together with its
        ' number 3 and index 1, as asserted.
        Assert.Equal("AttType 3 1", $"{attribute("Type")} {attribute("Number")} {attribute("Index")}")
    End Sub

    <Fact>
    Public Sub AnItemCopiedAndMovedThroughTheMediaWebApiStandsUnderItsNewIds()
        _Host.WriteMediaItemToTheServersDatabase(41, "Traffic Bed")

        ' The copy's Result must be true. The second argument of each Assert.True is the whole
        ' answer, so a failure shows it.
        Dim copied = _Host.Send("Media/CopyMediaItem?sourceMediaId=41&destMediaId=42", "POST", "")
        ' The move starts from 42, the copy just made, so 41 keeps its item and 42 ends up empty.
        Dim moved = _Host.Send("Media/MoveMediaItem?sourceMediaId=42&destMediaId=43", "POST", "")

        Assert.True(Newtonsoft.Json.Linq.JObject.Parse(copied.Substring(4)).Value(Of Boolean)("Result"), copied)
        Assert.True(Newtonsoft.Json.Linq.JObject.Parse(moved.Substring(4)).Value(Of Boolean)("Result"), moved)
        ' Reading 41, 42 and 43 gives the original, then "(none)" for the id the move emptied,
        ' then the moved copy.
        Assert.Equal("Traffic Bed|(none)|Traffic Bed", String.Join("|", {41, 42, 43}.Select(AddressOf _Host.MediaItemTitle)))
    End Sub

    <Fact>
    Public Sub ATransportFileTheLibraryCannotWriteEndsItsConversionAsFailed()
        _Host.OpenSession("transport-1", canManageImporterGroups:=False)
        _Host.WriteMediaItemToTheServersDatabase(51, "Drive Time Promo")

        ' The session id must name an open session. The POST body is an empty JSON object.
        Dim started = _Host.Send("Media/CreateTransportFile?sessionId=transport-1&mediaId=51", "POST", "{}")

        ' The null-conditional gives Nothing when the answer has no Result, and the assertion that
        ' follows then fails with the full answer.
        Dim conversionGuid = Newtonsoft.Json.Linq.JObject.Parse(started.Substring(4))("Result")?.Value(Of String)("GUID")
        Assert.True(conversionGuid IsNot Nothing, started)
        ' The conversion ends as Fail with progress 100, meaning it ran to its end rather than
        ' timing out.
        Assert.Equal("Fail 100", _Host.WaitForTheConversionToEnd(conversionGuid))
    End Sub

    <Fact>
    Public Sub TheHashtagAndLinkOfABlueskyPostAfterAnAccentedLetterAreMarkedByTheirUtf8Bytes()
        ' The accented letter is two bytes in UTF-8. "Caf" and the accented letter take 5 bytes
        ' and a space follows, so "#news" runs from byte 6 to 11 and the 19-character link from
        ' byte 12 to 31.
        Dim facets = SocialMedia.BlueskyPoster.ProcessMessageForFacets($"Caf{ChrW(233)} #news https://example.org", Nothing)

        ' Each facet's byte range is shown as start-end, and the facets are joined with spaces.
        Assert.Equal("6-11 12-31", String.Join(" ", facets.Select(Function(f) $"{f.ByteStart}-{f.ByteEnd}")))
    End Sub

    <Fact>
    Public Sub AVoiceTrackToolStillRunningAtItsTimeoutIsStopped()
        ' The tool is asked to sleep 600 seconds under a one-minute timeout, so the first log line
        ' must report it stopped unfinished. The test takes at least a minute.
        Assert.StartsWith("Processing did not complete within sleep ", _Host.ProcessVoiceTrack("sleep", "600", timeoutMinutes:=1))
    End Sub

    <Fact>
    Public Sub AFavouritesSetAddedThroughTheHubRefusesItsNameTwiceAndKeepsTheItemWrittenToIt()
        _Host.OpenSession("favourites-1", canManageImporterGroups:=False)
        ' The item must exist before it can be put in a favourites set.
        _Host.WriteMediaItem("favourites-1", 81, "Top of the Hour")

        Assert.Equal("True", _Host.AddFavouritesSet("favourites-1", "Breakfast carts"))
        ' The second add with the same name is refused with the message shown.
        Assert.Equal("False There is already a favourites set with that name", _Host.AddFavouritesSet("favourites-1", "Breakfast carts"))
        ' The item is written at index 1 and is read back with its title.
        Assert.Equal("True; 1 81 Top of the Hour", _Host.WriteFavouriteAndReadTheSet("favourites-1", "Breakfast carts", 81))
    End Sub

    <Fact>
    Public Sub AnItemsAudioFileIsDownloadedAsStoredThroughTheMediaWebApi()
        _Host.OpenSession("download-1", canManageImporterGroups:=False)
        _Host.WriteMediaItemToTheServersDatabase(61, "News Sting")
        ' The server's database looks for item 61's audio in the temp folder under this name, as
        ' the download answer below shows.
        Dim audio = Path.Combine(Path.GetTempPath(), "000061.wav")
        ' These bytes are the whole file. The download must return them unchanged.
        File.WriteAllBytes(audio, {82, 73, 70, 70, 1, 2, 3})

        Dim answer = _Host.Send("Media/DownloadMediaFile?sessionId=download-1&mediaId=61&filePart=Audio&format=seFileThis")

        ' The body equals the file as written, with no conversion.
        Assert.Equal("200 RIFF" & ChrW(1) & ChrW(2) & ChrW(3), answer)
    End Sub

    <Fact>
    Public Sub ADeletedArtistGroupIsListedOnlyAmongTheDeletedOnesUntilItIsRestored()
        _Host.OpenSession("artists-1", canManageImporterGroups:=False)
        ' The hub answers with the new group's id, which the delete and restore calls need.
        Dim groupId = _Host.WriteArtistGroup("artists-1", "Eighties")

        Assert.Equal("True", _Host.DeleteOrRestoreArtistGroup("artists-1", groupId, restore:=False))
        ' Once deleted, the group appears only in the list that includes deleted groups.
        Assert.Equal("listed [] with deleted [Eighties]", _Host.ArtistGroupNames("artists-1"))
        Assert.Equal("True", _Host.DeleteOrRestoreArtistGroup("artists-1", groupId, restore:=True))
        ' Once restored, the group is listed in both lists.
        Assert.Equal("listed [Eighties] with deleted [Eighties]", _Host.ArtistGroupNames("artists-1"))
    End Sub

    <Fact>
    Public Sub ADeletedItemIsListedAsAPreviousVersionAndRestoredAtTheIdAskedFor()
        _Host.OpenSession("versions-1", canManageImporterGroups:=False)
        _Host.WriteMediaItem("versions-1", 91, "Old Promo")

        Assert.Equal("True", _Host.DeleteMediaItem("versions-1", 91))
        ' Deleting the item leaves exactly one previous version, stamped with its deletion time in
        ' UTC.
        Dim deletedUtc = _Host.PreviousVersions("versions-1", 91).Single
        ' The stamp lies within the last minute, so it is UTC and not local time.
        Assert.InRange(deletedUtc, Date.UtcNow.AddMinutes(-1), Date.UtcNow)
        ' The version is restored to id 92, not to its own id 91.
        Assert.Equal("True", _Host.RestorePreviousVersion("versions-1", 91, 92, deletedUtc))
        Assert.Equal("92 Old Promo", _Host.ReadMediaItems("versions-1", 92))
        ' Restoring takes the version out of item 91's previous versions.
        Assert.Empty(_Host.PreviousVersions("versions-1", 91))
    End Sub

    <Fact>
    Public Sub AnItemJustWrittenIsListedAsModifiedSinceAMinuteAgoUnderATimeZoneBehindUtc()
        ' The zone is changed before the session opens, so every later call in this domain runs
        ' with local time five hours behind UTC.
        _Host.UseATimeZoneFiveHoursBehindUtc()
        _Host.OpenSession("dates-1", canManageImporterGroups:=False)

        _Host.WriteMediaItem("dates-1", 95, "Weather Bed")

        ' The time is given in UTC. Item 95 is listed only if local and UTC times are not confused
        ' across the five-hour gap.
        Assert.Equal("95", _Host.ModifiedSince("dates-1", Date.UtcNow.AddMinutes(-1)))
    End Sub

    ''' <summary>Answers as part 004's Web API does (a BooleanResult) on this machine's address and its path, on a free port, recording each request.</summary>
    Private NotInheritable Class FakeAutoImporterApi
        Implements IDisposable

        ''' <summary>
        ''' The listener serves the auto-importer's v6 API path on the loopback address, the address
        ''' WriteImporterGroupCore registers for the auto-importer.
        ''' </summary>
        Private ReadOnly _Listener As New HttpListener
        ''' <summary>
        ''' The queue is concurrent because Serve adds to it on a pool thread while the test reads
        ''' it.
        ''' </summary>
        Public ReadOnly Property Requests As New Concurrent.ConcurrentQueue(Of String)
        Public ReadOnly Property Port As Integer

        Public Sub New()
            Port = FreePort()
            ' The prefix ends in "api/", so every request under the API path reaches this
            ' listener.
            _Listener.Prefixes.Add($"http://127.0.0.1:{Port}/BrMyriadAutoImporter/v6/api/")
            _Listener.Start()
            ' The listening loop runs on the thread pool. The returned task is not awaited, so the
            ' constructor returns at once.
            Dim unused = Task.Run(AddressOf Serve)
        End Sub

        Private Async Sub Serve()
            ' The loop stops once Dispose has closed the listener.
            While _Listener.IsListening
                Dim context As HttpListenerContext
                Try
                    ' Closing the listener makes a pending GetContextAsync throw, and returning
                    ' here ends the loop quietly.
                    context = Await _Listener.GetContextAsync()
                Catch ex As Exception
                    Return
                End Try
                ' The method and the path with its query are recorded before the answer is
                ' written, so a caller that has its answer sees its request already queued.
                Requests.Enqueue($"{context.Request.HttpMethod} {context.Request.Url.PathAndQuery}")
                ' Every request gets the same body, a BooleanResult with Result and Success both
                ' true.
                Dim body = Text.Encoding.UTF8.GetBytes("{""Result"":true,""Success"":true}")
                context.Response.ContentType = "application/json"
                context.Response.OutputStream.Write(body, 0, body.Length)
                ' Closing the response sends it and frees the connection for the next request.
                context.Response.Close()
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Listener.Close()
        End Sub
    End Class

End Class

''' <summary>The program's Application, engine and directory, and the hub as SignalR makes it for each call, in the test's own domain.</summary>
Public Class Part005MediaHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' This name is used both to construct and to open the database.
    ''' </summary>
    Private Const DatabaseName As String = "Part005Media"
    ''' <summary>
    ''' The program's own Application, made in this domain. Its settings are what the hub and the
    ''' Web API read.
    ''' </summary>
    Private ReadOnly _App As GaldeLio.MyriadRemote6.Serverd.Application

    Public Sub New()
        _App = New GaldeLio.MyriadRemote6.Serverd.Application()
        _App.LoggingBasePath = Path.Combine(Path.GetTempPath(), "Part005Logs")
        ' The directory is made with a product-info object that holds no licence.
        _App.DirectoryDatabase = New GaldeLio.Directory6.DirectoryDatabase(New GaldeLio.Directory6.ProductInfo("NoLicense", "NOPSQUID", "Part005", 0))
        ' The default directory database is opened synchronously, so the contacts below can be
        ' written at once.
        _App.DirectoryDatabase.OpenDefaultDatabaseAsync(True, True).Wait()
        ' A user in no security group, whom the directory grants nothing.
        _App.DirectoryDatabase.WriteContactAsync(New GaldeLio.Directory6.Contact With {.LoginName = "reporter", .AllowLogin = True}, True).Wait()
        ' The engine is given the dispatcher of the thread that builds the host. SignIn later adds
        ' sessions directly, without going through this dispatcher.
        RemoteEditEngine.Current = New RemoteEditEngine(Windows.Threading.Dispatcher.CurrentDispatcher, New RESSettings, True)
        Dim database As New MyriadDatabase(New SharedSettings.FileLocationsClass, DatabaseName, Nothing, True)
        ' Opened synchronously, so the station and the engine's reference below see an open
        ' database.
        database.OpenDatabaseAsync(DatabaseName, "", New OpenDatabaseParams(True, False)).Wait()
        ' Station 1 is the one every session is given in OpenSessionCore and the one the hub calls
        ' here are asked about.
        database.WriteStationInfo(New StationInfo With {.StationId = 1, .StationName = "Part 005 FM"})
        RemoteEditEngine.Current.InternalMyriadDatabase = database
        ' This is the folder StageFile writes into, one subfolder per connection id.
        _App.RemoteEditServerSettings.StagingDirectory = StagingFolder
        ' The password is URL-encoded with a space. The login name is the default that OpenSession
        ' signs in.
        Send("Security/CreateAdministratorAccount?loginName=presenter&newPassword=on%20air", "POST", "")
    End Sub

    ''' <summary>Makes this domain's local time five hours behind UTC: the zone goes into Mono's per-domain cache of the local zone, so other domains keep theirs.</summary>
    Public Sub UseATimeZoneFiveHoursBehindUtc()
        ' The local-zone cache is read through private reflection, as named here, from this
        ' domain's TimeZoneInfo type.
        Dim cache = GetType(TimeZoneInfo).GetField("s_cachedData", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
        ' The cached local zone is replaced by a custom one with a fixed offset of minus five
        ' hours and no daylight saving.
        cache.GetType().GetField("_localTimeZone", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(cache, TimeZoneInfo.CreateCustomTimeZone("UTC-5", TimeSpan.FromHours(-5), "UTC-5", "UTC-5"))
        ' For example, at 12:00 UTC the local time is now 07:00, a five-hour difference. Anything
        ' under 4.9 hours means the cache was not replaced.
        If Date.UtcNow - Date.Now < TimeSpan.FromHours(4.9) Then Throw New InvalidOperationException("The local time zone did not change")
    End Sub

    ''' <summary>The ids of the items the hub lists as modified since the time, comma-separated.</summary>
    Public Function ModifiedSince(connectionId As String, sinceUtc As Date) As String
        ' The first Result waits for the hub's task, and the second unwraps the result object to
        ' the list of items.
        Return String.Join(",", Hub(connectionId).ReadMediaItemsModifiedSince(sinceUtc).Result.Result.Select(Function(r) r.MediaId))
    End Function

    Public Function DeleteMediaItem(connectionId As String, mediaId As Integer) As String
        ' Ordinary flags and a 0 as the third argument, as the other hub calls here pass.
        Dim result = Hub(connectionId).DeleteMediaItem(mediaId, MyriadMedia.WriteMediaItemFlags.None, 0).Result
        ' The pattern "Result message" trimmed leaves just "True" when the message is empty.
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    ''' <summary>When the item's previous versions were deleted, as the hub lists them.</summary>
    Public Function PreviousVersions(connectionId As String, mediaId As Integer) As Date()
        ' Only the deletion times cross back to the test's domain, not the version objects.
        Return Hub(connectionId).ReadMediaItemPreviousVersions(mediaId).Result.Select(Function(v) v.DeletedDateUtc).ToArray
    End Function

    Public Function RestorePreviousVersion(connectionId As String, sourceMediaId As Integer, destMediaId As Integer, deletedUtc As Date) As String
        ' The deletion time picks which previous version of the source is restored.
        Dim result = Hub(connectionId).RestorePreviousVersion(sourceMediaId, destMediaId, deletedUtc, 0).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    Public Function WriteArtistGroup(connectionId As String, name As String) As Integer
        ' The group is written with ordinary flags, and the hub's result holds the new group's id.
        Return Hub(connectionId).WriteArtistGroup(New ArtistGroupInfo With {.Name = name}, MyriadMedia.WriteArtistGroupFlags.None).Result.Result
    End Function

    Public Function DeleteOrRestoreArtistGroup(connectionId As String, groupId As Integer, restore As Boolean) As String
        ' The If chooses which hub call runs, and its task is then awaited.
        Dim result = If(restore, Hub(connectionId).RestoreArtistGroup(groupId), Hub(connectionId).DeleteArtistGroup(groupId)).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    ''' <summary>The names of the artist groups the hub lists, without and with the deleted ones.</summary>
    Public Function ArtistGroupNames(connectionId As String) As String
        ' Called twice: once without and once with the deleted groups. Names within a list are
        ' joined by commas.
        Dim names = Function(includeDeleted As Boolean) String.Join(",", Hub(connectionId).ReadAllArtistGroups(includeDeleted, False).Result.Result.Select(Function(g) g.Name))
        Return $"listed [{names(False)}] with deleted [{names(True)}]"
    End Function

    ''' <summary>The setting that says which port the auto-importers' Web API answers on.</summary>
    Public Sub PointAtTheAutoImportersPort(port As Integer)
        ' This is a shared static setting, so it holds for every session in this domain until it
        ' is set again.
        GaldeLio.MyriadCore6.Connections.SharedFn.AutoImporterOpenApiPort = port
    End Sub

    ''' <summary>The answer of the part's own Web API (its StartupWebApp, served in memory) as "status body".</summary>
    Public Function Send(pathAndQuery As String, Optional method As String = "GET", Optional jsonBody As String = Nothing) As String
        ' A new in-memory instance of the program's Web API startup for each call. No socket is
        ' opened, and the host and port in the URL are only part of the request.
        Dim api = InMemoryApi.Create(GetType(RemoteEditEngine).Assembly, "GaldeLio.MyriadRemote6.Serverd.Connections.StartupWebApp")
        Dim request As New Net.Http.HttpRequestMessage(New Net.Http.HttpMethod(method), "http://localhost:6947/api/" & pathAndQuery)
        ' A body is attached only when one is given, so GET calls carry no content.
        If jsonBody IsNot Nothing Then request.Content = New Net.Http.StringContent(jsonBody, Text.Encoding.UTF8, "application/json")
        ' Waits synchronously for the in-memory pipeline's answer.
        Dim response = api.SendAsync(request, CancellationToken.None).Result
        ' The numeric status is followed by a space and then the body, so callers strip the first
        ' four characters for a three-digit status.
        Return $"{CInt(response.StatusCode)} {response.Content?.ReadAsStringAsync().Result}"
    End Function

    Public Sub WriteMediaItemToTheServersDatabase(mediaId As Integer, title As String)
        ' Written straight to the engine's internal database, bypassing both the hub and any
        ' session.
        RemoteEditEngine.Current.InternalMyriadDatabase.Media.WriteItem(New MediaItem With {.MediaId = mediaId, .ItemTitle = title}, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
    End Sub

    ''' <summary>The title of the item in the server's database, "(none)" when there is no such item.</summary>
    Public Function MediaItemTitle(mediaId As Integer) As String
        ' The null-conditional turns a missing item into "(none)".
        Return If(RemoteEditEngine.Current.InternalMyriadDatabase.Media.ReadItem(mediaId, True)?.ItemTitle, "(none)")
    End Function

    ''' <summary>The conversion's status and progress as the Web API reports them once it has ended (waits up to ten seconds).</summary>
    Public Function WaitForTheConversionToEnd(conversionGuid As String) As String
        Dim conversion As Newtonsoft.Json.Linq.JToken = Nothing
        ' Up to 100 polls, 100 ms apart, which is the ten seconds the summary states.
        For attempt = 1 To 100
            conversion = Newtonsoft.Json.Linq.JObject.Parse(Send("Media/GetConversionProgress?conversionGuid=" & conversionGuid).Substring(4))("Result")
            Dim status = CType(conversion.Value(Of Integer)("Status"), GaldeLio.MyriadCore6.ConversionStatusEnum)
            ' Idle, InProgress and Processing count as not ended. Any other status returns with
            ' the progress, for example "Fail 100".
            If status <> GaldeLio.MyriadCore6.ConversionStatusEnum.Idle AndAlso status <> GaldeLio.MyriadCore6.ConversionStatusEnum.InProgress AndAlso status <> GaldeLio.MyriadCore6.ConversionStatusEnum.Processing Then Return $"{status} {conversion.Value(Of Double)("Progress")}"
            Thread.Sleep(100)
        Next
        ' After the last poll, the last progress read is returned in full so that a failure shows
        ' it.
        Return $"still running: {conversion}"
    End Function

    ''' <summary>Queues a voice track for the tool set in the server's settings, as an upload does, and starts it as the engine's timer does: the first log line about it (waits up to the timeout and fifteen seconds more).</summary>
    Public Function ProcessVoiceTrack(tool As String, arguments As String, timeoutMinutes As Integer) As String
        ' The three settings are read by the processor when it starts a file, so they are set
        ' before the file is queued.
        _App.RemoteEditServerSettings.VoiceLinkProcessingFile = tool
        _App.RemoteEditServerSettings.VoiceLinkProcessingArgs = arguments
        _App.RemoteEditServerSettings.VoiceLinkProcessingTimeout = timeoutMinutes
        ' An empty temp file stands in for the uploaded voice track.
        AudioFileProcessor.AddFile(Path.GetTempFileName())
        ' Starts the queued file as the engine's timer would.
        AudioFileProcessor.NextFiles()
        ' The deadline lets the tool run the whole timeout plus fifteen seconds before the wait
        ' gives up.
        Dim deadline = Date.UtcNow.AddMinutes(timeoutMinutes).AddSeconds(15)
        Do
            ' Only the first log line that starts with "Process" counts, whatever else has been
            ' logged.
            Dim logged = RemoteEditEngine.Current.SharedLogging.Items.Select(Function(i) i.Text).FirstOrDefault(Function(t) t.StartsWith("Process"))
            ' Answers "(none)" when the deadline passes with no such line.
            If logged IsNot Nothing OrElse Date.UtcNow > deadline Then Return If(logged, "(none)")
            Thread.Sleep(200)
        Loop
    End Function

    Private Shared Function Hub(connectionId As String) As ConnectionSr
        ' A new hub object for every call, carrying only the connection id. The hub finds the
        ' session through that id, which SignIn stores as the session id.
        Return New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}
    End Function

    ''' <summary>Signs the user (the administrator unless named) in on the connection and gives the session station 1, with the features its enabler grants.</summary>
    Public Sub OpenSession(connectionId As String, canManageImporterGroups As Boolean, Optional loginName As String = "presenter")
        Try
            OpenSessionCore(connectionId, canManageImporterGroups, loginName)
        Catch ex As Exception
            ' The new exception carries the whole original text, with its type and stack, as its
            ' message, in a framework exception type that the test's domain can load.
            Throw New InvalidOperationException(ex.ToString)
        End Try
    End Sub

    Private Sub OpenSessionCore(connectionId As String, canManageImporterGroups As Boolean, loginName As String)
        ' Signs the contact in and adds its connection to the engine's sessions.
        Dim connection = SignIn(connectionId, loginName)
        ' The session's database, opened through the hub as a client opens it.
        If connection.MyriadDatabase Is Nothing Then
            ' The hub opens the session's database as it would for a client. A failure throws with
            ' the hub's message.
            Dim opened = Hub(connectionId).OpenDatabase(Nothing).Result
            If Not opened.Result Then Throw New InvalidOperationException(opened.FailOrExceptionMessage)
        End If
        ' Station 1 is the one the constructor wrote.
        connection.StationId = 1
        ' The station's enabler, as OpenStation hands it on once the check has passed: media editing, and
        ' importer-group management with Anywhere Plus only.
        Dim enabler As New GaldeLio.MyriadDatabaseCore6.Stations.StationEnablerCodeInfo With {.AnywhereSchedule = True, .AnywherePlus = canManageImporterGroups}
        ' The connection's non-public method is invoked through reflection with the enabler.
        GetType(RemoteConnection).GetMethod("UpdateConnectionEnabledFeatures", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(connection, {enabler})
    End Sub

    ''' <summary>
    ''' Signs the user in as the hub's login does once the directory has checked the password:
    ''' the user's connection is queued, taken up by a server instance and added to the engine's
    ''' sessions. The engine adds sessions through its WPF dispatcher, whose Invoke Mono's WindowsBase
    ''' lacks, so the session is added here on the dispatcher's own thread.
    ''' </summary>
    Private Function SignIn(connectionId As String, loginName As String) As RemoteConnection
        ' Shared settings are made once per domain, on the first sign-in. The data folder gets a
        ' new Guid, so domains never share it.
        If _App.SharedSettings Is Nothing Then
            _App.SharedSettings = New SharedSettings
            _App.SharedSettings.FileLocations.Users = Path.Combine(Path.GetTempPath(), "Part005Users")
            _App.SharedSettings.FileLocations.Data = Path.Combine(Path.GetTempPath(), "Part005Data-" & Guid.NewGuid.ToString("N"))
        End If
        ' Reads the contact by login name. Its password is not checked here.
        Dim contact = _App.DirectoryDatabase.ReadContactByLoginNameAsync(loginName, True).Result
        Dim user = GaldeLio.MyriadDatabaseCore6.ContactExtensions.GetAsMyriadUser(contact)
        ' The connection is queued through the manager's non-public static method, as a login
        ' would queue it.
        Dim connection = DirectCast(GetType(RemoteConnectionManager).GetMethod("QueueNewUserConnection", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).
            Invoke(Nothing, {user, connectionId, GaldeLio.MyriadRemote6.Core.SessionInformation.ConnectionTypeEnum.Remote}), RemoteConnection)
        Dim instance As New RemoteEditServerInstance
        ' The instance's non-public Connection property is set, tying the instance and the
        ' connection to each other.
        GetType(RemoteEditServerInstance).GetProperty("Connection", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(instance, connection)
        connection.ServiceInstance = instance
        ' The connection id becomes the session id, which is how GetFromSessionId and the Web
        ' API's sessionId parameter find this session.
        connection.SessionId = connectionId
        ' Taken off the queue, since the session is added straight to the engine on the next step.
        RemoteConnectionManager.RemoveQueuedConnection(connection)
        ' Added to the engine's active connections directly, not through the dispatcher.
        RemoteEditEngine.Current.ActiveConnections.Add(connection)
        Return connection
    End Function

    ''' <summary>Writes the item (with the attribute number at station 1 when one is given) through the hub, sent as JSON as the hub's wire sends it.</summary>
    Public Function WriteMediaItem(connectionId As String, mediaId As Integer, title As String, Optional attributeType As AttributeTypeInfo.AttributesTypeEnum = 0, Optional attributeNumber As Integer = 0) As String
        Dim item As New MediaItem With {.MediaId = mediaId, .ItemTitle = title}
        ' With the default number 0 no attribute is added. An attribute is placed at station 1
        ' with 0 as its third argument.
        If attributeNumber > 0 Then item.ItemAttributes.Add(New ItemAttribute(1, attributeType, 0, attributeNumber))
        ' The JSON round trip makes the hub receive the item as deserialised from the wire, not
        ' the object built here.
        item = Newtonsoft.Json.JsonConvert.DeserializeObject(Of MediaItem)(Newtonsoft.Json.JsonConvert.SerializeObject(item))
        Dim result = Hub(connectionId).WriteMediaItem(item, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None).Result
        Return $"{result.Result}"
    End Function

    ''' <summary>The ids the hub's search finds for the title, comma-separated.</summary>
    Public Function SearchByTitle(connectionId As String, title As String) As String
        ' The search is by item title only.
        Dim result = Hub(connectionId).SearchMediaAsync(New SearchMediaParams With {.SearchItemTitle = True, .ItemTitle = title}).Result
        If Not result.Success Then Return "failed: " & result.FailOrExceptionMessage
        ' Matching ids are joined by commas. A title that matches nothing gives no ids.
        Return String.Join(",", result.Result.Items.Select(Function(i) i.MediaId))
    End Function

    ''' <summary>A mass change of the items by task: "started" or "refused: why" (starting a task needs the engine's WPF dispatcher, which Mono lacks).</summary>
    Public Function MassChange(connectionId As String, ParamArray mediaIds() As Integer) As String
        ' Station 1 and the given ids, with 0 as the last argument.
        Dim result = Hub(connectionId).MassChangeMediaByTask(1, New Media.MassChange.MassChangeMediaParams With {.MediaIds = mediaIds.ToList}, 0).Result
        Return If(result.Success, "started", "refused: " & result.FailOrExceptionMessage)
    End Function

    ''' <summary>
    ''' One staging folder per domain, named with a new Guid, so tests never see one another's
    ''' staged files.
    ''' </summary>
    Private Shared ReadOnly StagingFolder As String = Path.Combine(Path.GetTempPath(), "Part005Staging-" & Guid.NewGuid.ToString("N"))

    ''' <summary>Puts a file (the bytes given, else a few bytes of its own) in the session's staging folder, as the upload actions put the client's files there; answers its text.</summary>
    Public Function StageFile(connectionId As String, name As String, Optional content As Byte() = Nothing) As String
        ' Each connection has its own subfolder, which is why a path climbing with ".." into a
        ' sibling folder reaches another session's files.
        Dim folder = Path.Combine(StagingFolder, connectionId)
        Directory.CreateDirectory(folder)
        ' Unless content is given, the file holds a new Guid's text, which the caller can then
        ' match in what the hub reads back.
        Dim text = Guid.NewGuid.ToString("N")
        ' When content is given, it is written in place of the text, but the text is still
        ' returned.
        File.WriteAllBytes(Path.Combine(folder, name), If(content, System.Text.Encoding.UTF8.GetBytes(text)))
        Return text
    End Function

    Public Function StagedFileKept(connectionId As String, name As String) As Boolean
        Return File.Exists(Path.Combine(StagingFolder, connectionId, name))
    End Function

    Public Function ImportStagedFile(connectionId As String, name As String, mediaId As Integer) As String
        ' The name is relative to the session's staging subfolder. The import uses default
        ' parameters.
        Dim result = Hub(connectionId).ImportMediaFileFromStaging(name, mediaId, New MyriadMedia.ImportMediaFileParams).Result
        ' On success, answers the new item's id and title. Otherwise, answers the hub's message.
        Return If(result.Success, $"{result.Result.MediaId} {result.Result.ItemTitle}", "failed: " & result.FailOrExceptionMessage)
    End Function

    ''' <summary>Imports a staged file by task, as a client sends it, and waits for the task to end; its final status, and whether the staged file is still there.</summary>
    Public Function ImportStagedFileByTask(connectionId As String, name As String, mediaId As Integer) As String
        Part005Host.DetachTheEnginesTaskListHandlers()
        Dim manager = RemoteEditEngine.Current.TaskManager
        ' Starts the task on station 1. The hub's result holds the task's Guid.
        Dim started = Hub(connectionId).ImportMediaFileFromStagingByTask(name, mediaId, New MyriadMedia.ImportMediaFileParams, 1).Result
        If Not started.Success Then Return "failed: " & started.FailOrExceptionMessage
        Dim status = MyriadTasks.MyriadTaskBase.TaskStatusEnum.Running
        ' Up to 100 polls, 50 ms apart, about five seconds in all.
        For attempt = 1 To 100
            Dim running = manager.ActiveTasks.FirstOrDefault(Function(t) t.TaskGuid = started.Result)
            ' A task still listed as active gives its own status. Once it has left that list, the
            ' final status kept in the manager's memory cache is used.
            status = If(running IsNot Nothing, running.Status, manager.GetFinalTaskStatusFromMemoryCache(started.Result).Status)
            ' Pending and Running mean not yet ended. Any other status stops the wait.
            If status <> MyriadTasks.MyriadTaskBase.TaskStatusEnum.Pending AndAlso status <> MyriadTasks.MyriadTaskBase.TaskStatusEnum.Running Then Exit For
            Thread.Sleep(50)
        Next
        ' If the wait ran out, the last status read, Pending or Running, is returned.
        Return $"{status}, staged file kept: {StagedFileKept(connectionId, name)}"
    End Function

    Private Shared Function Describe(result As ObjectResult(Of MediaImportWizard.MediaImportSummary)) As String
        If Not result.Success Then Return "failed: " & result.FailOrExceptionMessage
        Dim s = result.Result
        ' The totals, then each item as "title id action", joined by commas. For example, "2
        ' items: 1 new, 0 updated, 1 skipped; Held Song 40 Skip, New Song 41 Create".
        Return $"{s.TotalItems} items: {s.NewItems} new, {s.UpdatedItems} updated, {s.SkippedItems} skipped; " & String.Join(", ", s.Items.Select(Function(i) $"{i.ItemTitle} {i.MediaId} {i.Action}"))
    End Function

    ''' <summary>The hub's summary of a staged file, as the import wizard previews it.</summary>
    Public Function ImportItemsSummary(connectionId As String, name As String) As String
        ' The preview is for station 1, with default importer settings.
        Return Describe(Hub(connectionId).GetImportItemsSummary(1, name, New MediaImportWizard.RemoteMediaImporterSettings).Result)
    End Function

    ''' <summary>Where the hub places an item with the id 40 and a new one: new items from the start id on, items the library holds skipped.</summary>
    Public Function DestinationSummary(connectionId As String, startMediaId As Integer) As String
        ' The second item has no media id set, so its destination id is left for the hub to place.
        Dim items As New List(Of MediaImportWizard.MediaImportItem) From {New MediaImportWizard.MediaImportItem With {.MediaId = 40, .ItemTitle = "Held Song"}, New MediaImportWizard.MediaImportItem With {.ItemTitle = "New Song"}}
        ' SkipExisting makes an item whose id the library holds be skipped rather than
        ' overwritten.
        Dim settings As New MediaImportWizard.RemoteMediaImporterSettings With {.StartMediaId = startMediaId, .OverwriteMode = MediaImportWizard.OverwriteModeEnum.SkipExisting}
        Return Describe(Hub(connectionId).GetMediaImportDestinationSummary(1, items, settings).Result)
    End Function

    ''' <summary>Writes report files (oldest first) where the list import writes its reports, and returns the names the hub lists for the station.</summary>
    Public Function ImportReportFilenames(connectionId As String, stationId As Integer, ParamArray names() As String) As String
        ' The reports folder is the "ImportWizard" folder under the session's database log folder.
        Dim folder = Path.Combine(RemoteConnectionManager.GetFromSessionId(connectionId).MyriadDatabase.FileLocations.Logs, "ImportWizard")
        Directory.CreateDirectory(folder)
        For i = 0 To names.Length - 1
            File.WriteAllText(Path.Combine(folder, names(i)), "<html></html>")
            ' File i is dated names.Length − i minutes ago. For three names, that is 3, 2 and 1
            ' minutes ago, so each later name is newer.
            File.SetLastWriteTimeUtc(Path.Combine(folder, names(i)), Date.UtcNow.AddMinutes(i - names.Length))
        Next
        Dim result = Hub(connectionId).GetMediaImportReportFilenames(stationId).Result
        ' The report files are removed once the hub has answered, whether or not it succeeded.
        Array.ForEach(names, Sub(n) File.Delete(Path.Combine(folder, n)))
        Return If(result.Success, String.Join(",", result.Result), "failed: " & result.FailOrExceptionMessage)
    End Function

    ''' <summary>Posts a file to the media Web API's session list upload as a multipart form, as clients send it: "status body".</summary>
    Public Function UploadImportSessionListFile(connectionId As String, fileName As String, importSongs As Boolean, importLinks As Boolean) As String
        Dim api = InMemoryApi.Create(GetType(RemoteEditEngine).Assembly, "GaldeLio.MyriadRemote6.Serverd.Connections.StartupWebApp")
        Dim content As New Net.Http.MultipartFormDataContent
        ' Three bytes under the form field "file", with the file name quoted as in a multipart
        ' header.
        content.Add(New Net.Http.ByteArrayContent({1, 2, 3}), "file", $"""{fileName}""")
        ' The session id and both import flags go in the query. The flags are written as True or
        ' False.
        Dim request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, $"http://localhost:6947/api/Media/UploadImportSessionListFile?sessionId={connectionId}&importSongs={importSongs}&importLinks={importLinks}") With {.Content = content}
        Dim response = api.SendAsync(request, CancellationToken.None).Result
        Return $"{CInt(response.StatusCode)} {response.Content?.ReadAsStringAsync().Result}"
    End Function

    ''' <summary>The hub's check before a mass change of the items: "Result message".</summary>
    Public Function PreMassChangeCheck(connectionId As String, ParamArray mediaIds() As Integer) As String
        ' The check runs for station 1 and returns before any change is made.
        Dim result = Hub(connectionId).PreMassChangeCheck(1, New Media.MassChange.MassChangeMediaParams With {.MediaIds = mediaIds.ToList}).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    ''' <summary>Gives the session a news database (part 009's, not opened: no SQL Server here), closes it through the hub: "success, news database open: ...".</summary>
    Public Function CloseNewsDatabase(connectionId As String) As String
        Dim connection = RemoteConnectionManager.GetFromSessionId(connectionId)
        ' The news database is constructed but never opened.
        connection.MyriadNewsDatabase = New GaldeLio.MyriadNewsDatabaseCore6.Database.NewsDatabase(Nothing, New SharedSettings.FileLocationsClass)
        Dim result = Hub(connectionId).CloseNewsDatabase().Result
        ' The Success flag and the message are written side by side, followed by whether the
        ' connection still holds a news database.
        Return $"{result.Success}{result.FailOrExceptionMessage}, news database open: {connection.MyriadNewsDatabase IsNot Nothing}"
    End Function

    Public Function AddFavouritesSet(connectionId As String, title As String) As String
        ' Adds a personal favourites set with the given title. A title that is already used is
        ' refused, as the test shows.
        Dim result = Hub(connectionId).AddFavouritesSet(GaldeLio.MyriadDatabaseCore6.DbCoreShared.FavouritesTypeEnum.PersonalSet, title).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    ''' <summary>Puts the item first in the personal set and reads the set back: "Result message", then the items as "index id title".</summary>
    Public Function WriteFavouriteAndReadTheSet(connectionId As String, title As String, mediaId As Integer) As String
        ' The media item is written at index 1 of the set with this title.
        Dim written = Hub(connectionId).WriteFavouritesSetItem(GaldeLio.MyriadDatabaseCore6.DbCoreShared.FavouritesTypeEnum.PersonalSets, title, 1, mediaId).Result
        Dim read = Hub(connectionId).ReadFavouritesSet(GaldeLio.MyriadDatabaseCore6.DbCoreShared.FavouritesTypeEnum.Personal, title).Result
        ' The write's "Result message", then each favourite as "index id title".
        Return $"{written.Result} {written.FailOrExceptionMessage}".Trim & "; " & String.Join(", ", read.Result.FavouritesList.Select(Function(f) $"{f.FavouriteIndex} {f.MediaId} {f.MediaItem.ItemTitle}"))
    End Function

    Public Function ReadMediaItems(connectionId As String, mediaId As Integer) As String
        ' One id is read, with no additional information.
        Dim result = Hub(connectionId).ReadMediaItems(New List(Of Integer) From {mediaId}, False, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None).Result
        If Not result.Success Then Return "failed: " & result.FailOrExceptionMessage
        ' Items are joined by semicolons as "id title". An id with no item gives no entries.
        Return String.Join(";", result.Result.Select(Function(i) $"{i.MediaId} {i.ItemTitle}"))
    End Function

    ''' <summary>
    ''' Registers an auto-importer on this machine's address as part 004 registers itself, and writes a
    ''' group of that location: through the hub, or straight to the database as part 004's own
    ''' settings would; the group's reference.
    ''' </summary>
    Public Function WriteImporterGroupAndRegisterTheAutoImporter(connectionId As String, name As String, throughHub As Boolean) As Integer
        Try
            Return WriteImporterGroupCore(connectionId, name, throughHub)
        Catch ex As Exception
            Throw New InvalidOperationException(ex.ToString)
        End Try
    End Function

    Private Function WriteImporterGroupCore(connectionId As String, name As String, throughHub As Boolean) As Integer
        Dim database = RemoteEditEngine.Current.InternalMyriadDatabase
        ' The auto-importer is registered on the loopback address, where FakeAutoImporterApi
        ' listens.
        Dim location = database.RegisterLocationAsync(New RegisterLocationParams("127.0.0.1", LocationInfo.SoftwareTypeEnum.AutoImporter6, "6", Nothing, "Part005")).Result
        If Not throughHub Then
            ' Written to storage directly, with the registered location's id. The reference is
            ' read back from the object once the write has finished.
            Dim stored As New ImporterGroups.ImporterGroup(database) With {.GroupName = name, .LocationId = location.Result}
            database.ImporterGroupStorage.WriteImporterGroupAsync(stored).Wait()
            Return stored.Reference
        End If
        ' The hub hands out a new group object, which is filled in and written back.
        Dim newGroup = Hub(connectionId).GetNewImporterGroup().Result
        If newGroup.Result Is Nothing Then Throw New InvalidOperationException(newGroup.FailOrExceptionMessage)
        Dim group = newGroup.Result
        group.GroupName = name
        group.LocationId = location.Result
        Dim written = Hub(connectionId).WriteImporterGroup(group).Result
        If Not written.Success Then Throw New InvalidOperationException(written.FailOrExceptionMessage)
        ' The written group's reference comes from the hub's result.
        Return written.Result
    End Function

    ''' <summary>The hub's answer as "Result message".</summary>
    Public Function StartImporterGroup(connectionId As String, reference As Integer) As String
        ' The hub sends the start to the auto-importer's Web API on the port set by
        ' PointAtTheAutoImportersPort.
        Dim result = Hub(connectionId).StartImporterGroup(reference).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    Public Function StopImporterGroup(connectionId As String, reference As Integer) As String
        Dim result = Hub(connectionId).StopImporterGroup(reference).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    ''' <summary>A WAV file of a quarter second of a square wave at the level (1 = full scale), made with NAudio.</summary>
    Public Shared Function MakeWav(level As Double) As Byte()
        Dim stream As New MemoryStream
        ' 8000 Hz, 16-bit mono. The writer is disposed before the stream is read, so the WAV
        ' header is complete.
        Using writer As New NAudio.Wave.WaveFileWriter(stream, New NAudio.Wave.WaveFormat(8000, 16, 1))
            ' 2000 samples at 8000 Hz last a quarter second. Each 40-sample period is 20 samples
            ' at +level and 20 at −level, a 200 Hz square wave whose peak is the level.
            Dim samples = Enumerable.Range(0, 2000).Select(Function(i) CSng(If(i Mod 40 < 20, level, -level))).ToArray
            writer.WriteSamples(samples, 0, samples.Length)
        End Using
        Return stream.ToArray
    End Function

    ''' <summary>Writes, through the hub, a media range holding every id whose normalisation brings an item's peak to the level.</summary>
    Public Sub WriteMediaRangeNormalisedToPeak(connectionId As String, leveldB As Single)
        ' The range 1 through 999999 covers every id these tests write.
        Dim range As New MediaRange With {.StartId = 1, .EndId = 999999}
        ' Peak mode at the given level in dB.
        range.Settings.Normalisation = New MediaRange.NormalisationSettings With {.Mode = GaldeLio.Multimedia6.NormalisationModeEnum.Peak, .LeveldB = leveldB}
        Dim written = Hub(connectionId).WriteMediaRanges(New List(Of MediaRange) From {range}).Result
        If Not written.Result Then Throw New InvalidOperationException(written.FailOrExceptionMessage)
    End Sub

    ''' <summary>Writes an audio item in the library's audio format through the hub, as a client sends it, and puts the file where the hub says the item's audio is.</summary>
    Public Sub WriteMediaItemWithAudio(connectionId As String, mediaId As Integer, audio As Byte())
        ' The audio format is the database's primary one, as read through the hub's settings.
        Dim item As New MediaItem With {.MediaId = mediaId, .ItemTitle = "Bed " & mediaId, .ContentType = GaldeLio.MyriadCore6.MediaContentTypesEnum.Audio, .AudioFormat = Hub(connectionId).GetDatabaseSettings().Result.Media.PrimaryAudioFormat}
        Hub(connectionId).WriteMediaItem(item, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None).Wait()
        ' The bytes go to the item's MediaLocation as the item holds it after the hub's write.
        File.WriteAllBytes(item.MediaLocation, audio)
    End Sub

    Public Function NormaliseMediaItem(connectionId As String, mediaId As Integer) As String
        ' The hub's result is used directly, not awaited.
        Dim result = Hub(connectionId).NormaliseMediaItem(mediaId)
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    ''' <summary>Turns the database setting on through the hub, as a client writes the database's settings.</summary>
    Public Sub ProcessMediaPermanentlyDuringImport(connectionId As String)
        Dim settings = Hub(connectionId).GetDatabaseSettings().Result
        ' Only this one setting is changed before the whole settings object is written back.
        settings.Media.PermanentlyProcessMediaDuringImport = True
        Dim written = Hub(connectionId).WriteDatabaseSettings(settings).Result
        If Not written.Result Then Throw New InvalidOperationException(written.FailOrExceptionMessage)
    End Sub

    ''' <summary>The item's levels as the hub reads it back: "gain g, peak p, left l, right r" (dB).</summary>
    Public Function ReadLevels(connectionId As String, mediaId As Integer) As String
        Dim item = Hub(connectionId).ReadMediaItems(New List(Of Integer) From {mediaId}, False, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None).Result.Result.Single
        ' The null-conditionals let an item without levels answer with blanks instead of throwing.
        Dim levels = item.Levels?.LevelsSummary
        Return $"gain {item.Levels?.CustomGaindB}, peak {levels?.PeakdB}, left {levels?.LeftMaxdB}, right {levels?.RightMaxdB}"
    End Function

    ''' <summary>The peak of the item's audio file in dB, read with NAudio.</summary>
    Public Function AudioPeakdB(mediaId As Integer) As Double
        ' The file is located through the server's internal database, not through a session.
        Using reader As New NAudio.Wave.WaveFileReader(RemoteEditEngine.Current.InternalMyriadDatabase.Media.ReadItem(mediaId, True).MediaLocation)
            Dim samples(CInt(reader.SampleCount) - 1) As Single
            ' Every sample is read as a float, with full scale at 1.
            NAudio.Wave.WaveExtensionMethods.ToSampleProvider(reader).Read(samples, 0, samples.Length)
            ' The largest absolute sample in dB. For MakeWav(0.5) unprocessed, 20·log10(0.5) ≈
            ' -6.02.
            Return 20 * Math.Log10(samples.Max(Function(s) Math.Abs(s)))
        End Using
    End Function

    ''' <summary>Imports a staged image into the item through the hub: the image's location as answered, and the text of the item's image as the hub then reads it; or why it failed.</summary>
    Public Function ImportStagedImage(connectionId As String, name As String, mediaId As Integer) As String
        ' The image is imported as image 1 of the item. The hub's result is used directly.
        Dim result = Hub(connectionId).ImportMediaImageFromStaging(name, mediaId, 1)
        If Not result.Success Then Return "failed: " & result.FailOrExceptionMessage
        ' On success, answers the location followed by a space and the image's text as read back.
        Return $"{result.Result.Location} {ReadMediaImage(connectionId, mediaId)}"
    End Function

    ''' <summary>The text of the item's image as the hub reads it.</summary>
    Public Function ReadMediaImage(connectionId As String, mediaId As Integer) As String
        ' When the hub returns no bytes, an empty array stands in, so the call answers empty text
        ' rather than throwing.
        Return Text.Encoding.UTF8.GetString(If(Hub(connectionId).ReadMediaImage(mediaId, MediaImage.ImageTypeEnum.Main).Result, New Byte() {}))
    End Function

    Public Function CopyMediaItem(connectionId As String, sourceMediaId As Integer, destMediaId As Integer) As String
        ' Copies the source to the destination id, with 0 as the third argument.
        Dim result = Hub(connectionId).CopyMediaItem(sourceMediaId, destMediaId, 0).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

End Class
