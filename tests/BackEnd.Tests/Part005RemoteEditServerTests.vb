Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports GaldeLio.MyriadRemote6.Serverd
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>Part 005's program as the management service starts it, under Mono on the WPF stand-ins.</summary>
Public Class Part005ProgramTests

    <Fact>
    Public Sub StartRunsTheEngineAndItsWebHostThenEndsAtTheStationEnablerCheck()
        Dim port = FreePort()

        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MyriadRES6d.exe")
        Dim info As New ProcessStartInfo("mono", $"""{exe}"" /Profile=Part005-{Guid.NewGuid:N} /Database=MyriadPlayout /ForceHttpModePort={port}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True}
        ' WPF's imaging types (for the news icon export at start) come from their stand-in's own folder.
        info.EnvironmentVariables("MONO_PATH") = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "wpf-core")
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(info)
            Dim errors = p.StandardError.ReadToEndAsync()
            Dim output = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(60000), "the program did not end")

            Assert.Contains($"http://+:{port}/BrMyriadRES/v6", output)
            Assert.Contains("Started remote engine", output)
            ' The station enabler (licence) check refuses: the stand-in's enabler codes carry no features.
            Assert.Contains("cannot be opened because does not have valid features code", output)
            Assert.Contains("Shutting down", output)
        End Using
    End Sub

End Class

''' <summary>
''' Part 005's hub and Web API as its program makes them: the Application (WPF allows one per process,
''' which other parts' tests make too, so it lives in an application domain of its own), the engine
''' with the profile's settings, the directory users sign in against, and the part's own StartupWebApp
''' served in memory.
''' </summary>
Public Class Part005RemoteEditServerTests
    Implements IDisposable

    Private ReadOnly _Domain As AppDomain
    Private ReadOnly _Host As Part005Host

    Public Sub New()
        _Domain = AppDomain.CreateDomain("part005-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part005Host).Assembly.FullName, GetType(Part005Host).FullName), Part005Host)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub GetStatusAnswersTheEnginesConnectionCountAtTheAddressThePlayoutMonitorPolls()
        ' Part 007's remote edit server tile polls this path (on https, port 6947: here plain http on a free port, as /ForceHttpModePort= asks).
        Dim polled = New GaldeLio.MyriadPlayoutMonitor6.Connections.ApplicationConnectionSettings(GaldeLio.MyriadRemote6.Core.ApplicationTypeEnum.RES, "127.0.0.1").GetApplicationApiUrlSuffix()
        Dim answer = _Host.GetFromTheEnginesWebHost(polled & "Application/GetStatus")

        Assert.StartsWith("200 ", answer)
        Assert.Equal(0, JObject.Parse(answer.Substring(4)).Value(Of Integer)("CurrentConnectionsCount"))
    End Sub

    <Fact>
    Public Sub RequestShutdownRefusesAWrongValidationKey()
        Dim answer = _Host.Send("Application/RequestShutdown?validationKey=not-the-key")

        Assert.StartsWith("200 ", answer)
        Dim result = JObject.Parse(answer.Substring(4))
        Assert.False(result.Value(Of Boolean)("Result"))
        Assert.True(_Host.EngineStillRunning, "a refused request shut the program down")
    End Sub

    <Fact>
    Public Sub ALoginWithAWrongPasswordIsRefusedAndOpensNoSession()
        Dim refused = _Host.Login("session-1", "presenter", "wrong password")

        Assert.StartsWith("False ", refused)
        Assert.Contains("not correct", refused)
        Assert.Equal(0, _Host.SessionCount)
    End Sub

    <Fact>
    Public Sub ALoginWithTheRightPasswordOpensASessionForTheUserThatTheSessionListShows()
        Assert.Equal("True ", _Host.Login("session-1", "presenter", "on air"))

        Assert.Equal(1, _Host.SessionCount)
        Assert.Equal("presenter", _Host.SessionUser("session-1"))
        Dim sessions = _Host.Send("Session/GetSessions")
        Assert.StartsWith("200 ", sessions)
        Assert.Equal("presenter", JArray.Parse(sessions.Substring(4)).Single.Value(Of String)("Username"))
    End Sub

    <Fact>
    Public Sub SecurityCreateAdministratorAccountMakesAnAccountThatSignsInAndRefusesTheNameTwice()
        Dim made = _Host.Post("Security/CreateAdministratorAccount?loginName=breakfast&newPassword=early%20start", "")
        Dim again = _Host.Post("Security/CreateAdministratorAccount?loginName=breakfast&newPassword=other", "")

        Assert.True(JObject.Parse(made.Substring(4)).Value(Of Boolean)("Result"), made)
        Assert.Equal("", _Host.SignInCheck("breakfast", "early start"))
        Assert.Equal("That user already exists error", JObject.Parse(again.Substring(4)).Value(Of String)("FailMessage"))
    End Sub

    <Fact>
    Public Sub TheCopyrightReportCountsEachMediaItemsPlaysOnTheStation()
        _Host.OpenDatabase("Part005Copyright")
        Assert.Equal("True ", _Host.Login("session-2", "presenter", "on air"))
        _Host.GiveTheSessionStation1WithMediaEditing("session-2")
        _Host.AddPlay(1, 7, "Morning song", New Date(2026, 3, 2, 8, 0, 0, DateTimeKind.Utc))
        _Host.AddPlay(1, 7, "Morning song", New Date(2026, 3, 2, 9, 0, 0, DateTimeKind.Utc))
        _Host.AddPlay(2, 7, "Morning song", New Date(2026, 3, 2, 9, 30, 0, DateTimeKind.Utc))

        Assert.Equal("7 Morning song 2", _Host.CopyrightReport("session-2", 1, New Date(2026, 3, 2, 0, 0, 0, DateTimeKind.Utc), New Date(2026, 3, 3, 0, 0, 0, DateTimeKind.Utc)))
    End Sub

    <Fact>
    Public Sub DatabaseReadLocationsListsTheLocationsRegisteredWithTheEnginesDatabase()
        _Host.OpenDatabase("Part005Locations")
        _Host.RegisterLocation("STUDIO-PC")

        Dim answer = _Host.Send("Database/ReadLocations")

        Assert.StartsWith("200 ", answer)
        Dim location = JArray.Parse(answer.Substring(4)).Single
        Assert.Equal("STUDIO-PC", location.Value(Of String)("NetworkName"))
    End Sub

    <Fact>
    Public Sub TrafficWriteAdvertLogsWritesABreakToTheStationsAdvertLogFileOfItsLocalDay()
        Dim folder = Path.Combine(Path.GetTempPath(), "Part005Adverts-" & Guid.NewGuid.ToString("N"))
        _Host.OpenDatabase("Part005Adverts")
        _Host.SetAdvertLogsFolder(3, folder)
        Dim breakUtc = New Date(2026, 3, 2, 10, 0, 0, DateTimeKind.Local).ToUniversalTime

        Dim answer = _Host.Post("Traffic/WriteAdvertLogs?stationId=3",
            "[{""DateTimeUtc"":""" & breakUtc.ToString("o") & """,""MediaId"":401,""AdvertTitle"":""Garden centre"",""SchedulerReference"":""SP-9"",""Duration"":""00:00:30""}]")

        Assert.StartsWith("200 ", answer)
        Assert.True(JObject.Parse(answer.Substring(4)).Value(Of Boolean)("Result"))
        Dim line = File.ReadAllLines(Path.Combine(folder, "20260302.log")).First
        Assert.Equal({"2026-03-02 10:00:00", "", "401", "Garden centre", "SP-9", "30", ""}, line.Split(CChar(vbTab)))
    End Sub

    <Fact>
    Public Sub PlayLogsReadPlayLogsAnswersThePlaysOfTheStationAndTimesGivenInTheQuery()
        _Host.OpenDatabase("Part005PlayLogs")
        _Host.AddPlay(1, 7, "Morning song", New Date(2026, 3, 2, 8, 0, 0, DateTimeKind.Utc))
        _Host.AddPlay(2, 8, "Other station's song", New Date(2026, 3, 2, 8, 30, 0, DateTimeKind.Utc))
        _Host.AddPlay(1, 9, "Next day's song", New Date(2026, 3, 3, 8, 0, 0, DateTimeKind.Utc))
        _Host.AddPlay(1, 10, "Today's song", Date.Today.AddHours(12).ToUniversalTime)
        Dim plays = Function(answer As String) String.Join("|", JObject.Parse(answer.Substring(4))("Result").Select(Function(p) $"{p("MediaId")} {p("Title")}"))

        Assert.Equal("7 Morning song", plays(_Host.Send("PlayLogs/ReadPlayLogs?StationId=1&StartDateTimeUtc=2026-03-02T00:00:00&EndDateTimeUtc=2026-03-02T23:59:59")))
        ' Without a query, today's log.
        Assert.Equal("10 Today's song", plays(_Host.Send("PlayLogs/ReadPlayLogs")))
    End Sub

    <Fact>
    Public Sub AMediaUpdateSendingOnlyAnEndBeforeTheItemsStoredStartIsRefused()
        _Host.OpenDatabase("Part005MediaDates")
        _Host.AddMediaItemToTheEnginesDatabase(31, "Spring promo")
        Dim started = _Host.Send("Media/UpdateMediaItem?mediaId=31", "PATCH", "{""StartDateTimeUtc"":""2026-04-01T00:00:00Z""}")

        Dim ended = _Host.Send("Media/UpdateMediaItem?mediaId=31", "PATCH", "{""EndDateTimeUtc"":""2026-03-01T00:00:00Z""}")

        Assert.Equal("", JObject.Parse(started.Substring(4)).Value(Of String)("FailMessage"))
        Assert.Equal("The EndDateTimeUtc must be greater than the StartDateTimeUtc", JObject.Parse(ended.Substring(4)).Value(Of String)("FailMessage"))
    End Sub

    <Fact>
    Public Sub APreviewWhoseConversionFailsEndsAsFailedWithTheConvertersReason()
        _Host.OpenDatabase("Part005Preview")
        Assert.Equal("True ", _Host.Login("preview-1", "presenter", "on air"))
        _Host.GiveTheSessionStation1WithMediaEditing("preview-1")

        Assert.Equal("Failed No audio converter is available here.", _Host.PreviewConversionEnd("preview-1", 41))
    End Sub

End Class

''' <summary>Part 005's settings file (RemoteEditServerSettings.xml in the profile's folder) as its start loads it.</summary>
Public Class Part005SettingsTests

    <Fact>
    Public Sub ASettingsFileWithoutApiKeysIsGivenThemAndStillHasItsStagingFolderCreated()
        Dim profile = "Part005Settings-" & Guid.NewGuid.ToString("N")
        Dim staging = Path.Combine(Path.GetTempPath(), profile, "Staging")
        Dim folder = GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared.GetMyriadLocalFilesDirectory(profile, GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared.MyriadVersionEnum.v6)
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "RemoteEditServerSettings.xml"), $"<sharedSettings><serverConfiguration><stagingDirectory>{staging}</stagingDirectory></serverConfiguration></sharedSettings>")

        Dim settings As New RESSettings
        Assert.True(settings.LoadProfile(profile, True))

        Assert.True(Directory.Exists(staging), "the staging folder was not created")
        Assert.Equal(settings.OpenApi.ReadKey, XDocument.Load(Path.Combine(folder, "RemoteEditServerSettings.xml")).Root.Element("openApi").Element("readKey").Value)
    End Sub

End Class

''' <summary>The program's Application, engine and directory, made in the test's own domain.</summary>
Public Class Part005Host
    Inherits MarshalByRefObject

    Protected ReadOnly _App As GaldeLio.MyriadRemote6.Serverd.Application
    Private ReadOnly _Api As HttpMessageInvoker

    Public Sub New()
        _App = New GaldeLio.MyriadRemote6.Serverd.Application()
        _App.LoggingBasePath = Path.Combine(Path.GetTempPath(), "Part005Logs")
        _App.SharedSettings = New GaldeLio.MyriadDatabaseCore6.SharedSettings
        ' The directory the start opens (OpenDefaultDatabaseAsync makes it the one users sign in against), with one user.
        _App.DirectoryDatabase = New GaldeLio.Directory6.DirectoryDatabase(New GaldeLio.Directory6.ProductInfo("NoLicense", "NOPSQUID", "Part005", 0))
        _App.DirectoryDatabase.OpenDefaultDatabaseAsync(True, True).Wait()
        RemoteEditEngine.Current = New RemoteEditEngine(Windows.Threading.Dispatcher.CurrentDispatcher, New RESSettings, True)

        _Api = InMemoryApi.Create(GetType(RemoteEditEngine).Assembly, "GaldeLio.MyriadRemote6.Serverd.Connections.StartupWebApp")
        ' Its user, an administrator made through the Web API.
        Post("Security/CreateAdministratorAccount?loginName=presenter&newPassword=on%20air", "")
    End Sub

    Public ReadOnly Property EngineStillRunning As Boolean
        Get
            Return RemoteEditEngine.Current IsNot Nothing AndAlso Not RemoteEditEngine.Current.ShutdownCalled
        End Get
    End Property

    Public ReadOnly Property SessionCount As Integer
        Get
            Return RemoteEditEngine.Current.ActiveConnections.Count
        End Get
    End Property

    Public Function SessionUser(connectionId As String) As String
        Return RemoteConnectionManager.GetFromSessionId(connectionId).MyriadUser.LoginName
    End Function

    ''' <summary>
    ''' The engine's TaskAdded and TasksRemoved handlers list a task through its WPF dispatcher's Invoke(Action), which
    ''' Mono's WindowsBase lacks: tests that run a task detach them, and the manager keeps the task as it does for every caller.
    ''' </summary>
    Public Shared Sub DetachTheEnginesTaskListHandlers()
        For Each handlerField In {"TaskAddedEvent", "TasksRemovedEvent"}
            GetType(GaldeLio.MyriadDatabaseCore6.MyriadTasks.MyriadTaskManager).GetField(handlerField, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(RemoteEditEngine.Current.TaskManager, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Logs in through a hub made for the caller's connection, as SignalR makes one per call; answers "Result message".
    ''' The login ends by adding the session's connection through the engine's WPF dispatcher (Dispatcher.Invoke(Action)),
    ''' which Mono's WindowsBase lacks: there the test takes it from the queue and adds it as that call does.
    ''' </summary>
    Public Function Login(connectionId As String, userName As String, password As String, Optional appType As GaldeLio.MyriadRemote6.Core.ClientApplicationTypeEnum = GaldeLio.MyriadRemote6.Core.ClientApplicationTypeEnum.Unknown) As String
        Dim hub As New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}
        Try
            Dim result = hub.LoginWithApplicationType(userName, password, appType).Result
            Return $"{result.Result} {result.FailOrExceptionMessage}"
        Catch ex As AggregateException When TypeOf ex.InnerException Is MissingMethodException
            Dim connection = RemoteConnectionManager.GetQueuedConnection(userName, connectionId)
            RemoteConnectionManager.RemoveQueuedConnection(connection)
            RemoteEditEngine.Current.ActiveConnections.Add(connection)
            Return "True "
        End Try
    End Function

    ''' <summary>The engine's own database opened, as the engine's start opens it.</summary>
    Public Sub OpenDatabase(name As String)
        Dim db As New GaldeLio.MyriadDatabaseCore6.MyriadDatabase(Nothing, New GaldeLio.MyriadDatabaseCore6.SharedSettings.FileLocationsClass, _App.DirectoryDatabase)
        db.OpenDatabaseAsync(name, "", New GaldeLio.MyriadDatabaseCore6.OpenDatabaseParams(True, True)).Wait()
        RemoteEditEngine.Current.InternalMyriadDatabase = db
    End Sub

    Public Sub AddMediaItemToTheEnginesDatabase(mediaId As Integer, title As String)
        RemoteEditEngine.Current.InternalMyriadDatabase.Media.WriteItem(New GaldeLio.MyriadMediaEngineCore6.MediaItem With {.MediaId = mediaId, .ItemTitle = title}, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None, GaldeLio.MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.None)
    End Sub

    ''' <summary>
    ''' Asks the media Web API for a compressed preview of the item (written to the session's database first) and answers
    ''' the conversion's status and error once it has ended, as GetConversionProgress reports them (waits up to ten seconds).
    ''' </summary>
    Public Function PreviewConversionEnd(connectionId As String, mediaId As Integer) As String
        RemoteConnectionManager.GetFromSessionId(connectionId).MyriadDatabase.Media.WriteItem(New GaldeLio.MyriadMediaEngineCore6.MediaItem With {.MediaId = mediaId, .ItemTitle = "Preview me"}, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None, GaldeLio.MyriadDatabaseCore6.MyriadMedia.WriteMediaItemFlags.None)
        Dim started = Post($"Media/CreateMediaPreviewFile?sessionId={connectionId}&mediaId={mediaId}&format=Compressed&filePart=Audio", "")
        Dim conversionGuid = JObject.Parse(started.Substring(4))("Result")?.Value(Of String)("ConversionGuid")
        If conversionGuid Is Nothing Then Return started
        Dim conversion As JToken = Nothing
        For attempt = 1 To 100
            conversion = JObject.Parse(Send("Media/GetConversionProgress?conversionGuid=" & conversionGuid).Substring(4))("Result")
            If conversion.Value(Of Boolean)("IsComplete") Then Return $"{CType(conversion.Value(Of Integer)("Status"), GaldeLio.MyriadCore6.ConversionStatusEnum)} {conversion.Value(Of String)("ErrorMessage")}"
            Thread.Sleep(100)
        Next
        Return $"still running: {conversion}"
    End Function

    Public Sub RegisterLocation(machineName As String)
        RemoteEditEngine.Current.InternalMyriadDatabase.RegisterLocationAsync(New GaldeLio.MyriadDatabaseCore6.RegisterLocationParams(machineName, GaldeLio.MyriadDatabaseCore6.LocationInfo.SoftwareTypeEnum.Playout, "6.0", "", "Profile1")).Wait()
    End Sub

    Public Sub SetAdvertLogsFolder(stationId As Integer, folder As String)
        Dim settings = RemoteEditEngine.Current.InternalMyriadDatabase.GetStationSettings(stationId, True)
        settings.AdvertLogs.Folder = folder
        RemoteEditEngine.Current.InternalMyriadDatabase.WriteStationSettingsAsync(settings, True).Wait()
    End Sub

    ''' <summary>The session's database opened through the hub, and its station and features, as OpenStation hands them on once the enabler check has passed.</summary>
    Public Sub GiveTheSessionStation1WithMediaEditing(connectionId As String)
        Dim opened = New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}.OpenDatabase(Nothing).Result
        If Not opened.Result Then Throw New InvalidOperationException(opened.FailOrExceptionMessage)
        Dim connection = RemoteConnectionManager.GetFromSessionId(connectionId)
        connection.MyriadDatabase.WriteStationInfo(New GaldeLio.MyriadDatabaseCore6.StationInfo With {.StationId = 1})
        connection.StationId = 1
        Dim enabler As New GaldeLio.MyriadDatabaseCore6.Stations.StationEnablerCodeInfo With {.AnywhereSchedule = True}
        GetType(RemoteConnection).GetMethod("UpdateConnectionEnabledFeatures", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(connection, {enabler})
    End Sub

    Public Sub AddPlay(stationId As Integer, mediaId As Integer, title As String, playedUtc As Date)
        RemoteEditEngine.Current.InternalMyriadDatabase.PlayLog.AddPlayLogAsync(New GaldeLio.MyriadMediaEngineCore6.PlayLogItem(New GaldeLio.MyriadMediaEngineCore6.MediaItem With {.MediaId = mediaId, .ItemTitle = title}) With {
            .StationId = stationId, .StartDateTimeUtc = playedUtc}, True).Wait()
    End Sub

    ''' <summary>The hub's copyright report for the station between the times: "media id, title, play count" a line.</summary>
    Public Function CopyrightReport(connectionId As String, stationId As Integer, startUtc As Date, endUtc As Date) As String
        Dim hub As New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}
        Dim result = hub.ReadCopyrightReport(New GaldeLio.MyriadDatabaseCore6.IPlayLog.ReadDisplayItemsParams With {.StationId = stationId, .StartDateTimeUtc = startUtc, .EndDateTimeUtc = endUtc},
                                             New GaldeLio.MyriadDatabaseCore6.PlayHistory.CopyrightReportFormat).Result
        If result.Result Is Nothing Then Return result.FailOrExceptionMessage
        Return String.Join(vbLf, result.Result.Select(Function(l) $"{l.MediaId} {l.Title} {l.PlayCount}"))
    End Function

    ''' <summary>The directory's sign-in check, as the hub's login makes it: "" when it passes, else why not.</summary>
    Public Function SignInCheck(userName As String, password As String) As String
        Try
            Call New GaldeLio.Directory6.UserValidator().ValidateWithConnectionType(userName, password, False, "", False, Nothing, "")
            Return ""
        Catch ex As System.Security.SecurityException
            Return ex.Message
        End Try
    End Function

    ''' <summary>The answer of the engine's own web host (as its start serves it, on plain http on a free port) to a GET with the API read key, as "status body".</summary>
    Public Function GetFromTheEnginesWebHost(path As String) As String
        OpenDatabase("Part005WebHost")
        Dim port = FreePort()
        GetType(RemoteEditEngine).GetField("ForceHttpModePort", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, port)
        GetType(RemoteEditEngine).GetMethod("StartWebServicesHost", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(RemoteEditEngine.Current, Nothing)
        Try
            Using client As New HttpClient
                client.DefaultRequestHeaders.Add("X-API-Key", _App.RemoteEditServerSettings.OpenApi.ReadKey)
                Dim response = client.GetAsync($"http://127.0.0.1:{port}/{path}").Result
                Return $"{CInt(response.StatusCode)} {response.Content.ReadAsStringAsync().Result}"
            End Using
        Finally
            DirectCast(GetType(RemoteEditEngine).GetField("_WebServicesHostv6", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(RemoteEditEngine.Current), IDisposable).Dispose()
        End Try
    End Function

    ''' <summary>The answer to a POST of the JSON body as "status body".</summary>
    Public Function Post(pathAndQuery As String, json As String) As String
        Return Send(pathAndQuery, "POST", json)
    End Function

    ''' <summary>The answer to a request of the method with the JSON body as "status body".</summary>
    Public Function Send(pathAndQuery As String, method As String, json As String) As String
        Return Send(New HttpRequestMessage(New HttpMethod(method), "http://localhost:6947/api/" & pathAndQuery) With {.Content = New StringContent(json, Text.Encoding.UTF8, "application/json")})
    End Function

    ''' <summary>The answer as "status body".</summary>
    Public Function Send(pathAndQuery As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, "http://localhost:6947/api/" & pathAndQuery))
    End Function

    Private Function Send(request As HttpRequestMessage) As String
        request.Properties("MS_IsLocal") = New Lazy(Of Boolean)(Function() True)
        Dim response = _Api.SendAsync(request, CancellationToken.None).Result
        Return $"{CInt(response.StatusCode)} {response.Content?.ReadAsStringAsync().Result}"
    End Function

End Class
