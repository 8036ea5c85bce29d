Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Serverd
Imports Xunit
Imports Xunit.Abstractions
Imports Xunit.Sdk

<Assembly: TestCollectionOrderer("BackEnd.Tests.PlayoutHubFirstCollectionOrderer", "BackEnd.Tests")>

''' <summary>
''' Part 005's station, OCP and remote playout hub members as a signed-in session calls them, through the hub made per
''' call as SignalR makes it, in an application domain of its own (the program's Application is WPF).
''' </summary>
Public Class Part005StationTests
    Implements IDisposable

    Private ReadOnly _Domain As AppDomain
    Private ReadOnly _Host As Part005StationHost

    Public Sub New()
        _Domain = AppDomain.CreateDomain("part005-station-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part005StationHost).Assembly.FullName, GetType(Part005StationHost).FullName), Part005StationHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub OpeningAStationWithoutAnEnablerCodeIsRefused()
        Dim answer = _Host.OpenStation("session-1", 1)

        Assert.StartsWith("False ", answer)
        Assert.Contains("enabler code", answer)
        Assert.Equal(-1, _Host.SessionStationId("session-1"))
    End Sub

    <Fact>
    Public Sub AStationAttributeWrittenIsReadBack()
        _Host.GiveOpenStation("session-1", 1)

        Assert.Equal("True ", _Host.WriteAttribute("session-1", 1, 3, "Rock"))
        Assert.Equal("1/3 Rock", _Host.ReadAttributes("session-1", 1))
    End Sub

    <Fact>
    Public Sub AStationAttributeReadsBackByNumberAndByDescriptionWithItsLastModifiedDate()
        _Host.GiveOpenStation("session-1", 1)
        Dim modifiedUtc As New Date(2026, 3, 2, 9, 0, 0, DateTimeKind.Utc)
        _Host.WriteAttribute("session-1", 1, 3, "Rock", modifiedUtc)
        _Host.WriteMediaItemToTheServersDatabase(21, "Morning")

        Assert.Equal("Rock", _Host.ReadAttribute("session-2", 1, 3))
        Assert.Equal(modifiedUtc, _Host.ReadAttributesLastModified("session-2"))
        ' A Web API media update names the attribute by its description.
        Dim updated = _Host.Send("Media/UpdateMediaItem?mediaId=21", "PATCH", "{""PerStationAttributes"":[{""StationId"":1,""Attributes"":[{""Type"":1,""Description"":""Rock""}]}]}")
        Dim attribute = Newtonsoft.Json.Linq.JObject.Parse(updated.Substring(4))("Result")("PerStationAttributes").Single()("Attributes").Single()
        Assert.Equal("3 Rock", $"{attribute("Number")} {attribute("Description")}")
    End Sub

    <Fact>
    Public Sub AttributesGivenThroughTheMediaWebApiAreCountedAndListedAsTheStationsActiveOnes()
        _Host.GiveOpenStation("session-1", 1)
        Assert.StartsWith("200 ", _Host.WriteSongWithAttribute(31, 1, AttributeTypeInfo.AttributesTypeEnum.AttType, 3))
        _Host.WriteSongWithAttribute(32, 1, AttributeTypeInfo.AttributesTypeEnum.AttType, 3)
        _Host.WriteSongWithAttribute(33, 2, AttributeTypeInfo.AttributesTypeEnum.AttGender, 3)

        Assert.Equal("2", _Host.ItemCountUsingAttribute("session-1", -1, AttributeTypeInfo.AttributesTypeEnum.AttType, 3))
        Assert.Equal("AttType 3: 2", _Host.AttributeStats("session-1", 1))
        Dim active = _Host.Send("Station/ReadActiveStationAttributes?stationId=1")
        Assert.StartsWith("200 ", active)
        Assert.Equal("2", String.Join(",", Newtonsoft.Json.Linq.JObject.Parse(active.Substring(4))("Result").Select(Function(a) a.Value(Of String)("AttributeType"))))
    End Sub

    <Fact>
    Public Sub AStationCreatedThroughTheHubReadsBackIsRefusedTwiceAndReadsNothingOnceDeleted()
        _Host.GiveOpenStation("session-1", 1)

        Assert.Equal("True ", _Host.CreateStation("session-1", 7))
        Assert.Equal("7 Studio 7", _Host.ReadStation("session-1", 7))
        Assert.StartsWith("False Station 7 already exists", _Host.CreateStation("session-1", 7))
        Assert.Equal("True ", _Host.DeleteStation("session-1", 7))
        Assert.Equal("(none)", _Host.ReadStation("session-1", 7))
    End Sub

    <Fact>
    Public Sub DatabaseSettingsWrittenThroughOneSessionAreThoseOfAnotherSessionAndOfTheWebApi()
        _Host.GiveOpenStation("session-1", 1)
        _Host.WriteMediaItemToTheServersDatabase(21, "Morning")
        _Host.WriteMediaItemToTheServersDatabase(22, "Evening")

        Assert.Equal("True ", _Host.WriteSearchLimit("session-1", 1))
        Assert.Equal(1, _Host.ReadSearchLimit("session-2"))
        Dim found = Newtonsoft.Json.Linq.JObject.Parse(_Host.Send("Media/Search").Substring(4))("Items")
        Assert.Equal(1, found.Count)
    End Sub

    <Fact>
    Public Sub DropboxCredentialsWrittenThroughTheHubAreInTheStationSettingsTheEngineReads()
        _Host.GiveOpenStation("session-1", 1)

        Assert.Equal("True ", _Host.WriteMainLogsDropboxCredentials("session-1", 1, "main-logs-token"))
        Assert.Equal("main-logs-token", _Host.EnginesMainLogsDropboxToken(1))
    End Sub

    <Fact>
    Public Sub AnImporterGroupSavedThroughTheHubIsAnnouncedOnTheSettingsTopicAsItsOtherChangesAre()
        _Host.GiveOpenStation("session-1", 1)
        _Host.GiveAnywhereProFeatures("session-1")

        Assert.Equal("Settings ImporterGroup", _Host.WriteImporterGroupWithMessaging("session-1", "Songs"))
    End Sub

    <Fact>
    Public Sub ReadingTheStationSettingsThroughTheHubLeavesTheStoredDropboxTokenAndPlaylistFolderDetails()
        _Host.GiveOpenStation("client-5-20", 1)
        _Host.GiveOpenStation("client-6-0", 1)
        _Host.ReportClientVersion("client-5-20", "5.20.0")
        _Host.ReportClientVersion("client-6-0", "6.0.0")
        _Host.WritePlaylistFolderDetailsToTheServersDatabase(1, "Playlists")
        Assert.Equal("True ", _Host.WriteMainLogsDropboxCredentials("client-6-0", 1, "main-logs-token"))

        Assert.Equal("token '' folder ''", _Host.ReadStationSettings("client-5-20", 1))
        Assert.Equal("token '' folder 'Playlists'", _Host.ReadStationSettings("client-6-0", 1))
        Assert.Equal("main-logs-token", _Host.EnginesMainLogsDropboxToken(1))
        _Host.WriteBackStationSettings("client-6-0", 1)
        Assert.Equal("main-logs-token", _Host.EnginesMainLogsDropboxToken(1))
    End Sub

    <Fact>
    Public Sub ReadingTheOcpStationSettingsThroughTheHubLeavesTheStoredBlueskyPassword()
        _Host.GiveOpenStation("session-1", 1)
        _Host.GiveAnywhereProFeatures("session-1")
        Assert.Equal("True ", _Host.WriteBlueskyCredentials("session-1", 1, "studio.example", "app-password"))

        Assert.Equal("studio.example (none)", _Host.ReadOcpStationSettings("session-1", 1))
        Assert.Equal("True ", _Host.ReadBlueskyLists("session-1", 1))
        Assert.Equal("True ", _Host.WriteBackOcpStationSettings("session-1", 1))
        Assert.Equal("True ", _Host.ReadBlueskyLists("session-1", 1))
    End Sub

    <Fact>
    Public Sub ReadingTheBlueskyListsWithoutStoredCredentialsAnswersTheCredentialsRefusal()
        _Host.GiveOpenStation("session-1", 1)
        _Host.GiveAnywhereProFeatures("session-1")

        Assert.Equal("False Missing username and password", _Host.ReadBlueskyLists("session-1", 1))
        _Host.WriteBlueskyCredentials("session-1", 1, "studio.example", "app-password")
        Assert.Equal("True ", _Host.ReadBlueskyLists("session-1", 1))
    End Sub

    <Fact>
    Public Sub ReadLastReplicationDatesAnswersTheDatesAReplicationSessionSetThroughTheHub()
        Dim startUtc = Date.UtcNow
        _Host.SignInAReplicationClientWithStation1("replication-1")
        _Host.WriteClock("replication-1", "Breakfast")

        Dim dates = Newtonsoft.Json.Linq.JObject.Parse(_Host.Send("Station/ReadLastReplicationDates?stationId=1").Substring(4))
        Assert.True(dates.Value(Of Date?)("LastReplicationConnectionUtc") >= startUtc, dates.ToString)
        Assert.True(dates.Value(Of Date?)("LastScheduleReplicationUtc") >= startUtc, dates.ToString)
        Assert.Equal(dates.Value(Of Date)("LastScheduleReplicationUtc"), _Host.ReadLastScheduleReplication("session-2", 1))
    End Sub

    <Fact>
    Public Sub TheHubListsTheSignedInSessionsForAnAdministrator()
        _Host.GiveOpenStation("session-1", 1)

        Assert.Equal("presenter", _Host.SessionUsers("session-1"))
    End Sub

    <Fact>
    Public Sub APlayerActionWithNoPlayoutOpenedIsRefused()
        Assert.Equal("False Connection to playout location has not been opened", _Host.PlayPlayer("session-1", 1))
    End Sub

    <Fact>
    Public Sub ConnectingToAPlayoutIsRefusedForAStationWithoutAnEnablerCode()
        _Host.GiveOpenStation("session-1", 1)
        _Host.GiveAnywhereProFeatures("session-1")
        Dim locationId = _Host.RegisterLocation("session-1", "studio-pc", GaldeLio.MyriadDatabaseCore6.LocationInfo.SoftwareTypeEnum.MyriadRes)

        Assert.Equal("CannotConnectDueToStationEnablerCodeIssue Station does not have an enabler code", _Host.ConnectToPlayout("session-1", locationId))
    End Sub

    <Fact>
    Public Sub PlayoutLocationsListOnlyTheRemoteEditAndDefaultKinds()
        _Host.RegisterLocation("session-1", "res-pc", GaldeLio.MyriadDatabaseCore6.LocationInfo.SoftwareTypeEnum.MyriadRes)
        _Host.RegisterLocation("session-1", "ocp-pc", GaldeLio.MyriadDatabaseCore6.LocationInfo.SoftwareTypeEnum.MyriadOCPServer)

        Assert.Equal("True res-pc", _Host.PlayoutLocations("session-1"))
    End Sub

End Class

''' <summary>
''' Part 005's hub sending an OCP request to part 003's Web API on 127.0.0.1: 003's web host (its own
''' StartupWebApp, as its engine starts it) serves a station playing a song on the port 005 calls; the
''' station's OCP location is recorded in 005's database as a station's data. Each program's
''' Application lives in an application domain of its own.
''' </summary>
Public Class Part005OcpLinkTests
    Implements IDisposable

    Private ReadOnly _OcpDomain As AppDomain = NewDomain("part003-")
    Private ReadOnly _ServerDomain As AppDomain = NewDomain("part005-")
    Private ReadOnly _Ocp As Part003ApiHost = Make(Of Part003ApiHost)(_OcpDomain)
    Private ReadOnly _Server As Part005StationHost = Make(Of Part005StationHost)(_ServerDomain)

    Public Sub Dispose() Implements IDisposable.Dispose
        _Ocp.StopServing()
        AppDomain.Unload(_ServerDomain)
        AppDomain.Unload(_OcpDomain)
    End Sub

    <Fact>
    Public Sub ProcessStringIsAnsweredByTheStationsOcpProgram()
        _Ocp.Serve(GaldeLio.MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient.DefaultPort)
        _Server.GiveOpenStation("session-1", 1)
        _Server.GiveAnywhereProFeatures("session-1")
        _Server.RegisterOcpLocation(1, "127.0.0.1")

        Assert.Equal("True Blue Monday / New Order", _Server.ProcessOcpString("session-1", 1, "<OCP_NOW_ITEMTITLE> / <OCP_NOW_ARTISTNAMES>"))
    End Sub

End Class

''' <summary>
''' Part 005's hub reaching the station's playout program, part 001, on 127.0.0.1: 001's web host (its
''' StartupWebApp, as its web service host starts it) serves its hub PlayoutManager through the SignalR stand-in;
''' the session's playout manager client connects to it with the served SignalR client and the hub's
''' members are invoked by name. Each program's Application lives in an application domain of its own.
''' </summary>
Public Class Part005RemotePlayoutTests
    Implements IDisposable

    Private ReadOnly _PlayoutDomain As AppDomain = NewDomain("part001-")
    Private ReadOnly _ServerDomain As AppDomain = NewDomain("part005-")
    Private ReadOnly _Playout As Part001OnAirHost = Make(Of Part001OnAirHost)(_PlayoutDomain)
    Private ReadOnly _Server As Part005StationHost = Make(Of Part005StationHost)(_ServerDomain)

    ' The session's client stops first, then the playout's host. The playout's domain stays loaded until the run ends,
    ' and this class runs first (PlayoutHubFirstCollectionOrderer): under Mono, once a domain that served part 001's
    ' hub or ran its Web API is unloaded, the next domain that serves the hub crashes the runtime at its first hub call.
    Public Sub Dispose() Implements IDisposable.Dispose
        _Server.DisconnectFromPlayout("session-1")
        _Playout.StopServing()
        AppDomain.Unload(_ServerDomain)
    End Sub

    <Fact>
    Public Sub TheHubListsThePlayoutsOpenStationsFromPart001()
        Dim port = _Playout.Serve()
        _Server.GiveOpenStation("session-1", 1)

        Assert.Equal("Connected", _Server.ConnectPlayout("session-1", $"127.0.0.1:{port}", 1))
        Assert.Equal("True|Studio", _Server.PlayoutOpenStations("session-1"))
    End Sub

End Class

''' <summary>Part005Host's program with a signed-in session, made in the test's own domain.</summary>
Public Class Part005StationHost
    Inherits Part005Host

    ''' <summary>
    ''' A hub for the caller's connection, with the presenter signed in through the hub's login.
    ''' </summary>
    Private Function HubFor(connectionId As String) As ConnectionSr
        Dim hub As New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}
        If Not RemoteEditEngine.Current.GetActiveConnectionsBySessionId(connectionId).Any() Then
            hub.OnConnected().Wait()
            Login(connectionId, "presenter", "on air")
            Dim connection = RemoteConnectionManager.GetFromSessionId(connectionId)
            ' Then the session opens the playout database, as the server instance's OpenDatabase does for the clients.
            connection.MyriadDatabase = New MyriadDatabase(_App.SharedSettings.FileLocations, "MyriadPlayout", connection.MyriadUser, True)
            connection.MyriadDatabase.OpenDatabaseAsync(connectionId).Wait()
        End If
        Return hub
    End Function

    Public Function OpenStation(connectionId As String, stationId As Integer) As String
        Dim result = HubFor(connectionId).OpenStation(stationId).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    Public Function SessionStationId(connectionId As String) As Integer
        Return RemoteConnectionManager.GetFromSessionId(connectionId).StationId
    End Function

    ''' <summary>
    ''' Gives the session its open station as OpenStation does once the station enabler check has
    ''' passed for a code with remote administration (the check itself is not made to pass).
    ''' </summary>
    Public Sub GiveOpenStation(connectionId As String, stationId As Integer)
        HubFor(connectionId)
        With RemoteConnectionManager.GetFromSessionId(connectionId)
            ' The station is one of the database's.
            .MyriadDatabase.WriteStationInfo(New StationInfo With {.StationId = stationId, .StationName = "Test FM"})
            .StationId = stationId
            .CanRemoteAdminister = True
        End With
    End Sub

    Public Function WriteAttribute(connectionId As String, stationId As Integer, number As Integer, description As String, Optional lastModifiedUtc As Date = Nothing) As String
        Dim attribute As New StationAttribute With {.ItemType = MediaItemTypes.Song, .AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category,
                                                    .AttributeNumber = number, .Description = description}
        Dim result = HubFor(connectionId).WriteAllStationAttributes(stationId, New List(Of StationAttribute) From {attribute}, lastModifiedUtc).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>The description of the station's song category with the number, as the hub reads it.</summary>
    Public Function ReadAttribute(connectionId As String, stationId As Integer, number As Integer) As String
        Dim result = HubFor(connectionId).GetStationAttribute(stationId, MediaItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Category, number)
        Return If(result.Result?.Description, result.FailOrExceptionMessage)
    End Function

    Public Function ReadAttributesLastModified(connectionId As String) As Date
        Return HubFor(connectionId).ReadStationAttributesLastModifiedDate().Result
    End Function

    ''' <summary>A song written to the engine's database (opened as the program's start opens it).</summary>
    Public Sub WriteMediaItemToTheServersDatabase(mediaId As Integer, title As String)
        If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then OpenDatabase("MyriadPlayout")
        RemoteEditEngine.Current.InternalMyriadDatabase.Media.WriteItem(New MediaItem With {.MediaId = mediaId, .ItemTitle = title, .ItemType = MyriadItemTypes.Song}, MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
    End Sub

    ''' <summary>A song written to the engine's database, then given the attribute number at the station through the Web API's media update; answers its "status body".</summary>
    Public Function WriteSongWithAttribute(mediaId As Integer, stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, number As Integer) As String
        WriteMediaItemToTheServersDatabase(mediaId, $"Song {mediaId}")
        Return Send($"Media/UpdateMediaItem?mediaId={mediaId}", "PATCH", $"{{""PerStationAttributes"":[{{""StationId"":{stationId},""Attributes"":[{{""Type"":{CInt(attributeType)},""Number"":{number}}}]}}]}}")
    End Function

    ''' <summary>How many songs carry the attribute number at the station, as the hub counts them (or why not).</summary>
    Public Function ItemCountUsingAttribute(connectionId As String, stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, number As Integer) As String
        Dim result = HubFor(connectionId).ReadItemCountUsingStationAttribute(stationId, MediaItemTypes.Song, attributeType, number)
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    ''' <summary>The hub's counts of the station's attribute values as "type number: items" entries.</summary>
    Public Function AttributeStats(connectionId As String, stationId As Integer) As String
        Dim result = HubFor(connectionId).ReadAllStationCharacteristicStats(stationId, True)
        If Not result.Success Then Return result.FailOrExceptionMessage
        Return String.Join(", ", result.Result.CountsByAttribute.Select(Function(c) $"{c.AttributeType} {c.AttributeNumber}: {c.ItemCount}"))
    End Function

    Public Function CreateStation(connectionId As String, stationId As Integer) As String
        Dim station As New StationInfo With {.StationId = stationId, .StationName = $"Studio {stationId}"}
        Dim result = HubFor(connectionId).CreateStationWithParams(New MyriadDatabase.CreateStationParams With {.StationInfo = station}).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>The station as the hub reads it: "id name", or "(none)".</summary>
    Public Function ReadStation(connectionId As String, stationId As Integer) As String
        Dim result = HubFor(connectionId).ReadStationInfo(stationId).Result
        Return If(result.Result Is Nothing, "(none)", $"{result.Result.StationId} {result.Result.StationName}")
    End Function

    Public Function DeleteStation(connectionId As String, stationId As Integer) As String
        Dim result = HubFor(connectionId).DeleteStation(stationId).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>Writes database settings with the remote search limit through the hub, as a client sends them.</summary>
    Public Function WriteSearchLimit(connectionId As String, limit As Integer) As String
        Dim settings As New DatabaseSettings With {.Remote = New DatabaseSettings.RemoteSettings With {.LimitSearchResultsCount = limit}}
        Dim result = HubFor(connectionId).WriteDatabaseSettingsWithParams(settings, New GaldeLio.MyriadRemote6.Core.IDatabaseSr.WriteDatabaseSettingsParams).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    Public Function ReadSearchLimit(connectionId As String) As Integer
        Return HubFor(connectionId).GetDatabaseSettings().Result.Remote.LimitSearchResultsCount
    End Function

    ''' <summary>
    ''' A schedule replication client signed in through the hub's login, its database opened through the hub's OpenDatabase
    ''' (the engine's being open, as the program's start opens it), with station 1 and remote scheduling, as OpenStation
    ''' hands them on once the station enabler check has passed.
    ''' </summary>
    Public Sub SignInAReplicationClientWithStation1(connectionId As String)
        OpenDatabase("MyriadPlayout")
        Dim hub As New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}
        hub.OnConnected().Wait()
        Login(connectionId, "presenter", "on air", GaldeLio.MyriadRemote6.Core.ClientApplicationTypeEnum.Reserved_Schedule_Replication)
        GiveTheSessionStation1WithMediaEditing(connectionId)
    End Sub

    Public Function WriteClock(connectionId As String, name As String) As Integer
        Return HubFor(connectionId).WriteClock(Newtonsoft.Json.Linq.JObject.FromObject(New Schedule.Clock With {.ClockName = name, .StationId = 1})).Result.Result
    End Function

    Public Function WriteMainLogsDropboxCredentials(connectionId As String, stationId As Integer, token As String) As String
        Dim params As New GaldeLio.MyriadPlayoutCore6.IStationSr.WriteCredentialsParam With {
            .CredentialsType = GaldeLio.MyriadPlayoutCore6.IStationSr.CredentialsTypeEnum.MainlogsDropbox, .Username = "dropbox", .Token = token}
        Dim result = HubFor(connectionId).WriteStationCredentials(stationId, params).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>The station's main logs Dropbox token, as the engine's database reads its settings (its snapshot after a settings write does).</summary>
    Public Function EnginesMainLogsDropboxToken(stationId As Integer) As String
        If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then OpenDatabase("MyriadPlayout")
        Return RemoteEditEngine.Current.InternalMyriadDatabase.GetStationSettings(stationId, True).MainLogs.DropboxToken
    End Function

    Public Sub ReportClientVersion(connectionId As String, version As String)
        HubFor(connectionId).ReportClientVersion("Myriad Anywhere", version)
    End Sub

    ''' <summary>The station's settings, with item type details for playlist folders, written to the engine's database (opened as the program's start opens it).</summary>
    Public Sub WritePlaylistFolderDetailsToTheServersDatabase(stationId As Integer, caption As String)
        If RemoteEditEngine.Current.InternalMyriadDatabase Is Nothing Then OpenDatabase("MyriadPlayout")
        Dim details As New MyriadItemTypeDetailsClass With {.ItemType = MyriadItemTypes.PlaylistFolder, .Caption = caption}
        RemoteEditEngine.Current.InternalMyriadDatabase.WriteStationSettingsAsync(New StationSettings With {.StationId = stationId, .MyriadItemTypeDetails = {details}.ToList()}, True).Wait()
    End Sub

    ''' <summary>The station's settings as the hub reads them: their main logs Dropbox token and playlist folder caption.</summary>
    Public Function ReadStationSettings(connectionId As String, stationId As Integer) As String
        Dim result = HubFor(connectionId).GetStationSettings(stationId)
        Return If(result.Success, $"token '{result.Result.MainLogs.DropboxToken}' folder '{result.Result.GetMyriadItemTypeDetails(MyriadItemTypes.PlaylistFolder)?.Caption}'", result.FailOrExceptionMessage)
    End Function

    ''' <summary>Writes the station's settings through the hub as the hub reads them, as a client saves them unchanged (the hub refuses it at its station enabler check while no enabler code is found).</summary>
    Public Sub WriteBackStationSettings(connectionId As String, stationId As Integer)
        Dim hub = HubFor(connectionId)
        hub.WriteStationSettings(hub.GetStationSettings(stationId).Result).Wait()
    End Sub

    Public Function WriteBlueskyCredentials(connectionId As String, stationId As Integer, identity As String, password As String) As String
        Dim params As New GaldeLio.MyriadPlayoutCore6.IStationSr.WriteCredentialsParam With {
            .CredentialsType = GaldeLio.MyriadPlayoutCore6.IStationSr.CredentialsTypeEnum.OCPBluesky, .Username = identity, .Password = password}
        Dim result = HubFor(connectionId).WriteStationCredentials(stationId, params).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>The station's OCP settings as the hub reads them: their Bluesky identity and password.</summary>
    Public Function ReadOcpStationSettings(connectionId As String, stationId As Integer) As String
        Dim result = HubFor(connectionId).ReadOCPStationSettings(stationId).Result
        Return If(result.Success, $"{result.Result.BlueskyIdentity} {If(result.Result.BlueskyPassword, "(none)")}", result.FailOrExceptionMessage)
    End Function

    ''' <summary>Writes the station's OCP settings through the hub as the hub reads them, as a client saves them unchanged.</summary>
    Public Function WriteBackOcpStationSettings(connectionId As String, stationId As Integer) As String
        Dim hub = HubFor(connectionId)
        Dim result = hub.WriteOCPStationSettings(stationId, hub.ReadOCPStationSettings(stationId).Result.Result).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>Whether the hub signs in to Bluesky with the station's stored credentials to read its lists (or why not).</summary>
    Public Function ReadBlueskyLists(connectionId As String, stationId As Integer) As String
        Dim result = HubFor(connectionId).ReadSocialMediaLists(stationId, GaldeLio.MyriadPlayoutCore6.IStationSr.CredentialsTypeEnum.Bluesky).Result
        Return $"{result.Success} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>When the station's schedule was last replicated, as the hub reads the station's settings.</summary>
    Public Function ReadLastScheduleReplication(connectionId As String, stationId As Integer) As Date
        Return HubFor(connectionId).GetStationSettings(stationId).Result.LastScheduleReplicationUtc
    End Function

    ''' <summary>The users of the sessions the hub lists, or its refusal.</summary>
    Public Function SessionUsers(connectionId As String) As String
        Dim result = HubFor(connectionId).GetSessions()
        Return If(result.Success, String.Join(",", result.Result.Select(Function(s) s.Username)), result.FailOrExceptionMessage)
    End Function

    ''' <summary>Plays a player of the station's playout through the hub, as a remote client does.</summary>
    Public Function PlayPlayer(connectionId As String, playerReference As Integer) As String
        Dim result = HubFor(connectionId).PlayAsync(playerReference, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User).Result
        Return $"{result.Success} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>Registers a location with the session's database, as a program registers itself when it starts; answers its id.</summary>
    Public Function RegisterLocation(connectionId As String, machineName As String, softwareType As LocationInfo.SoftwareTypeEnum) As Integer
        HubFor(connectionId)
        Return RemoteConnectionManager.GetFromSessionId(connectionId).MyriadDatabase.RegisterLocationAsync(New RegisterLocationParams(machineName, softwareType, "6.0", "", "Profile1")).Result.Result
    End Function

    ''' <summary>The playout locations as the hub reads them: "Success names".</summary>
    Public Function PlayoutLocations(connectionId As String) As String
        Dim result = HubFor(connectionId).ReadPlayoutLocations().Result
        Return $"{result.Success} " & If(result.Result Is Nothing, result.FailOrExceptionMessage, String.Join(",", result.Result.Select(Function(l) l.NetworkName)))
    End Function

    Public Function ConnectToPlayout(connectionId As String, locationId As Integer) As String
        Dim result = HubFor(connectionId).ConnectToPlayout(locationId).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>Registers the OCP program's location (at the address) with the server's database and records it as the station's OCP location.</summary>
    Public Sub RegisterOcpLocation(stationId As Integer, address As String)
        Dim database = RemoteEditEngine.Current.InternalMyriadDatabase
        Dim locationId = database.RegisterLocationAsync(New RegisterLocationParams(address, LocationInfo.SoftwareTypeEnum.MyriadOCPServer, "6.0", "", "Profile1")).Result.Result
        database.OcpStorage.WriteOCPLocationAsync(stationId, locationId).Wait()
    End Sub

    ''' <summary>
    ''' The session may manage OCP and use playout remote, as OpenStation grants it for a station code
    ''' with Anywhere Pro once the check has passed. The engine's database is open, as the program's start opens it.
    ''' </summary>
    Public Sub GiveAnywhereProFeatures(connectionId As String)
        HubFor(connectionId)
        OpenDatabase("MyriadPlayout")
        Dim connection = RemoteConnectionManager.GetFromSessionId(connectionId)
        GetType(RemoteConnection).GetMethod("UpdateConnectionEnabledFeatures", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
            Invoke(connection, {New Stations.StationEnablerCodeInfo With {.AnywherePro = True}})
    End Sub

    Public Function ProcessOcpString(connectionId As String, stationId As Integer, text As String) As String
        Dim result = HubFor(connectionId).OCPProcessString(stationId, Ocp.OcpStringEncodingEnum.None, text).Result
        Return $"{result.Success} " & If(result.Success, result.Result, result.FailOrExceptionMessage)
    End Function

    ''' <summary>
    ''' Connects the session to the station's playout program, as ConnectToPlayout does once its checks
    ''' (permissions, the station enabler's playout-remote flag) have passed: a playout manager client
    ''' for the session's user, connected to the playout's address.
    ''' </summary>
    Public Function ConnectPlayout(connectionId As String, address As String, stationId As Integer) As String
        HubFor(connectionId)
        Dim session = RemoteConnectionManager.GetFromSessionId(connectionId)
        session.PlayoutRemoteManagerClient = New GaldeLio.MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient(session.ClientApplicationType, LocationInfo.SoftwareTypeEnum.Playout) With {
            .AuthenticationUsername = session.MyriadUser.LoginName, .AuthenticationPassword = session.MyriadUser.PasswordMd5}
        Dim result = session.PlayoutRemoteManagerClient.ConnectAsync(address, stationId, True).Result
        Return If(result.Success, result.Result.ToString(), result.FailOrExceptionMessage)
    End Function

    Public Sub DisconnectFromPlayout(connectionId As String)
        HubFor(connectionId).DisconnectFromPlayout().Wait()
    End Sub

    ''' <summary>The playout's open stations through the hub: "Success|names".</summary>
    Public Function PlayoutOpenStations(connectionId As String) As String
        Dim result = HubFor(connectionId).StationGetOpenStations().Result
        Return $"{result.Success}|" & If(result.Result Is Nothing, result.FailOrExceptionMessage, String.Join(",", result.Result.Select(Function(s) s.StationName)))
    End Function

    ''' <summary>The station's attributes as "station/number description" lines.</summary>
    Public Function ReadAttributes(connectionId As String, stationId As Integer) As String
        Dim result = HubFor(connectionId).ReadStationAttributesAsync(stationId, Nothing, Nothing).Result
        If Not result.Success Then Return result.FailOrExceptionMessage
        Return String.Join(vbLf, result.Result.Select(Function(a) $"{a.StationId}/{a.AttributeNumber} {a.Description}"))
    End Function

    ''' <summary>
    ''' Saves a new importer group through the hub while the engine has its messaging provider (made as its start makes it
    ''' for a service bus): "topic settings type" of each message sent, or why the save failed.
    ''' </summary>
    Public Function WriteImporterGroupWithMessaging(connectionId As String, name As String) As String
        Dim provider As New AzureMethods.AzureMessagingProvider("sb://part005", "RES0")
        GetType(RemoteEditEngine).GetProperty("AzureMessagingProvider", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(RemoteEditEngine.Current, provider)
        Dim group = HubFor(connectionId).GetNewImporterGroup().Result.Result
        group.GroupName = name
        Dim written = HubFor(connectionId).WriteImporterGroup(group).Result
        If Not written.Success Then Return written.FailOrExceptionMessage
        Return String.Join(vbLf, provider.SentMessages.Select(Function(m) $"{m.Item1.Topic} {DirectCast(m.Item2, Messaging.SettingsChangedMessage).SettingsType}"))
    End Function

End Class

''' <summary>
''' The test classes in xunit's own order, with Part005RemotePlayoutTests first: under Mono, a domain that serves part
''' 001's hub after another one that served it (or ran its Web API, as Part001ApiTests' domains do) was unloaded
''' crashes the runtime at its first hub call.
''' </summary>
Public Class PlayoutHubFirstCollectionOrderer
    Implements ITestCollectionOrderer

    Private ReadOnly _Default As ITestCollectionOrderer = New DefaultTestCollectionOrderer()

    Public Function OrderTestCollections(testCollections As IEnumerable(Of ITestCollection)) As IEnumerable(Of ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return _Default.OrderTestCollections(testCollections).OrderBy(Function(c) If(c.DisplayName.EndsWith("." & NameOf(Part005RemotePlayoutTests)), 0, 1)).ToList()
    End Function

End Class
