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
''' Application per process), a user signed in as the hub's login signs one in once the directory has
''' checked the password, and the session given the station that OpenStation gives it once the station
''' enabler check has passed.
''' </summary>
Public Class Part005MediaTests
    Implements IDisposable

    Private ReadOnly _Domain As AppDomain
    Private ReadOnly _Host As Part005MediaHost

    Public Sub New()
        _Domain = AppDomain.CreateDomain("part005-media-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part005MediaHost).Assembly.FullName, GetType(Part005MediaHost).FullName), Part005MediaHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub AMediaItemWrittenThroughTheHubIsFoundBySearchAndReadBack()
        _Host.OpenSession("media-1", canManageImporterGroups:=False)

        Assert.Equal("True", _Host.WriteMediaItem("media-1", 4711, "Morning Jingle"))
        Assert.Equal("4711", _Host.SearchByTitle("media-1", "morning jingle"))
        Assert.Equal("", _Host.SearchByTitle("media-1", "Evening Jingle"))
        Assert.Equal("4711 Morning Jingle", _Host.ReadMediaItems("media-1", 4711))
    End Sub

    <Fact>
    Public Sub AMassChangeIsRefusedWhenTheUserMayNotWriteEveryItem()
        _Host.OpenSession("mass-1", canManageImporterGroups:=False)

        Dim refused = _Host.MassChange("mass-1", 5, 500)
        Assert.StartsWith("refused", refused)
        Assert.Contains("1 - 100", refused)
    End Sub

    <Fact>
    Public Sub StartAndStopOfAnImporterGroupReachTheAutoImportersWebApi()
        _Host.OpenSession("groups-1", canManageImporterGroups:=True)
        Dim reference = _Host.WriteImporterGroupAndRegisterTheAutoImporter("groups-1", "Songs", throughHub:=True)

        Using autoImporter As New FakeAutoImporterApi
            _Host.PointAtTheAutoImportersPort(autoImporter.Port)
            Assert.Equal("True", _Host.StartImporterGroup("groups-1", reference))
            Assert.Equal("True", _Host.StopImporterGroup("groups-1", reference))

            Assert.Equal({$"POST /BrMyriadAutoImporter/v6/api/AutoImporter/StartImporterGroup?reference={reference}",
                          $"POST /BrMyriadAutoImporter/v6/api/AutoImporter/StopImporterGroup?reference={reference}"}, autoImporter.Requests.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub StartingAnImporterGroupIsRefusedOnAStationWithoutImporterGroupManagement()
        _Host.OpenSession("groups-2", canManageImporterGroups:=False)
        Dim reference = _Host.WriteImporterGroupAndRegisterTheAutoImporter("groups-2", "News", throughHub:=False)

        Using autoImporter As New FakeAutoImporterApi
            _Host.PointAtTheAutoImportersPort(autoImporter.Port)
            Dim refused = _Host.StartImporterGroup("groups-2", reference)

            Assert.StartsWith("False ", refused)
            Assert.Contains("Station not enabled for remote auto importer management", refused)
            Assert.Empty(autoImporter.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub TheMediaWebApiCountsTheItemsOfTheServersDatabase()
        _Host.WriteMediaItemToTheServersDatabase(12, "Station Ident")

        Dim answer = _Host.Send("Media/ReadMediaStatistics?fullDetails=false")

        Assert.StartsWith("200 ", answer)
        Assert.Equal(1, Newtonsoft.Json.Linq.JObject.Parse(answer.Substring(4)).Value(Of Integer)("TotalItems"))
    End Sub

    ''' <summary>Answers as part 004's Web API does (a BooleanResult) on this machine's address and its path, on a free port, recording each request.</summary>
    Private NotInheritable Class FakeAutoImporterApi
        Implements IDisposable

        Private ReadOnly _Listener As New HttpListener
        Public ReadOnly Property Requests As New Concurrent.ConcurrentQueue(Of String)
        Public ReadOnly Property Port As Integer

        Public Sub New()
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            _Listener.Prefixes.Add($"http://127.0.0.1:{Port}/BrMyriadAutoImporter/v6/api/")
            _Listener.Start()
            Dim unused = Task.Run(AddressOf Serve)
        End Sub

        Private Async Sub Serve()
            While _Listener.IsListening
                Dim context As HttpListenerContext
                Try
                    context = Await _Listener.GetContextAsync()
                Catch ex As Exception
                    Return
                End Try
                Requests.Enqueue($"{context.Request.HttpMethod} {context.Request.Url.PathAndQuery}")
                Dim body = Text.Encoding.UTF8.GetBytes("{""Result"":true,""Success"":true}")
                context.Response.ContentType = "application/json"
                context.Response.OutputStream.Write(body, 0, body.Length)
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

    Private Const DatabaseName As String = "Part005Media"
    Private ReadOnly _App As GaldeLio.MyriadRemote6.Serverd.Application

    Public Sub New()
        _App = New GaldeLio.MyriadRemote6.Serverd.Application()
        _App.LoggingBasePath = Path.Combine(Path.GetTempPath(), "Part005Logs")
        _App.DirectoryDatabase = New GaldeLio.Directory6.DirectoryDatabase(New GaldeLio.Directory6.ProductInfo("NoLicense", "NOPSQUID", "Part005", 0))
        _App.DirectoryDatabase.OpenDefaultDatabaseAsync(True, True).Wait()
        _App.DirectoryDatabase.WriteContactAsync(New GaldeLio.Directory6.Contact With {
            .LoginName = "presenter", .AllowLogin = True, .PasswordMd5 = GaldeLio.Directory6.DirectoryShared.CreateMd5Hash("on air")}, True).Wait()
        RemoteEditEngine.Current = New RemoteEditEngine(Windows.Threading.Dispatcher.CurrentDispatcher, New RESSettings, True)
        Dim database As New MyriadDatabase
        database.OpenDatabaseAsync(DatabaseName, "", New OpenDatabaseParams(True, False)).Wait()
        database.WriteStationInfo(New StationInfo With {.StationId = 1, .StationName = "Part 005 FM"})
        RemoteEditEngine.Current.InternalMyriadDatabase = database
    End Sub

    ''' <summary>The setting that says which port the auto-importers' Web API answers on.</summary>
    Public Sub PointAtTheAutoImportersPort(port As Integer)
        GaldeLio.MyriadCore6.Connections.SharedFn.AutoImporterOpenApiPort = port
    End Sub

    ''' <summary>The answer of the part's own Web API (its StartupWebApp, served in memory) as "status body".</summary>
    Public Function Send(pathAndQuery As String) As String
        Dim api = InMemoryApi.Create(GetType(RemoteEditEngine).Assembly, "GaldeLio.MyriadRemote6.Serverd.Connections.StartupWebApp")
        Dim request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, "http://localhost:6947/api/" & pathAndQuery)
        Dim response = api.SendAsync(request, CancellationToken.None).Result
        Return $"{CInt(response.StatusCode)} {response.Content?.ReadAsStringAsync().Result}"
    End Function

    Public Sub WriteMediaItemToTheServersDatabase(mediaId As Integer, title As String)
        RemoteEditEngine.Current.InternalMyriadDatabase.Media.WriteItem(New MediaItem With {.MediaId = mediaId, .ItemTitle = title}, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)
    End Sub

    Private Shared Function Hub(connectionId As String) As ConnectionSr
        Return New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}
    End Function

    ''' <summary>Signs the presenter in on the connection and gives the session station 1, with the features its enabler grants.</summary>
    Public Sub OpenSession(connectionId As String, canManageImporterGroups As Boolean)
        Try
            OpenSessionCore(connectionId, canManageImporterGroups)
        Catch ex As Exception
            Throw New InvalidOperationException(ex.ToString)
        End Try
    End Sub

    Private Sub OpenSessionCore(connectionId As String, canManageImporterGroups As Boolean)
        Dim connection = SignIn(connectionId)
        If connection.MyriadDatabase Is Nothing Then connection.MyriadDatabase = RemoteEditEngine.Current.InternalMyriadDatabase
        connection.StationId = 1
        ' The station's enabler, as OpenStation hands it on once the check has passed: media editing, and
        ' importer-group management with Anywhere Plus only.
        Dim enabler As New GaldeLio.MyriadDatabaseCore6.Stations.StationEnablerCodeInfo With {.AnywhereSchedule = True, .AnywherePlus = canManageImporterGroups}
        GetType(RemoteConnection).GetMethod("UpdateConnectionEnabledFeatures", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(connection, {enabler})
        connection.MyriadUser.MyriadPermissions = New MyriadPermissions With {.General = New MyriadPermissions.GeneralPermissions With {.CanEditDatabaseSettings = True}}
    End Sub

    ''' <summary>
    ''' Signs the presenter in as the hub's login does once the directory has checked the password:
    ''' the user's connection is queued, taken up by a server instance and added to the engine's
    ''' sessions. The engine adds sessions through its WPF dispatcher, whose Invoke Mono's WindowsBase
    ''' lacks, so the session is added here on the dispatcher's own thread.
    ''' </summary>
    Private Function SignIn(connectionId As String) As RemoteConnection
        If _App.SharedSettings Is Nothing Then
            _App.SharedSettings = New SharedSettings
            _App.SharedSettings.FileLocations.Users = Path.Combine(Path.GetTempPath(), "Part005Users")
        End If
        Dim contact = _App.DirectoryDatabase.ReadContactByLoginNameAsync("presenter", True).Result
        Dim user = GaldeLio.MyriadDatabaseCore6.ContactExtensions.GetAsMyriadUser(contact)
        Dim connection = DirectCast(GetType(RemoteConnectionManager).GetMethod("QueueNewUserConnection", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).
            Invoke(Nothing, {user, connectionId, GaldeLio.MyriadRemote6.Core.SessionInformation.ConnectionTypeEnum.Remote}), RemoteConnection)
        Dim instance As New RemoteEditServerInstance
        GetType(RemoteEditServerInstance).GetProperty("Connection", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(instance, connection)
        connection.ServiceInstance = instance
        connection.DirectoryDatabase = _App.DirectoryDatabase
        connection.MyriadUser.DirectoryPermissions = New GaldeLio.Directory6.DirectoryPermissions
        connection.SessionId = connectionId
        RemoteConnectionManager.RemoveQueuedConnection(connection)
        RemoteEditEngine.Current.ActiveConnections.Add(connection)
        Return connection
    End Function

    Public Function WriteMediaItem(connectionId As String, mediaId As Integer, title As String) As String
        Dim item As New MediaItem With {.MediaId = mediaId, .ItemTitle = title}
        Dim result = Hub(connectionId).WriteMediaItem(item, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None).Result
        Return $"{result.Result}"
    End Function

    ''' <summary>The ids the hub's search finds for the title, comma-separated.</summary>
    Public Function SearchByTitle(connectionId As String, title As String) As String
        Dim result = Hub(connectionId).SearchMediaAsync(New SearchMediaParams With {.SearchItemTitle = True, .ItemTitle = title}).Result
        If Not result.Success Then Return "failed: " & result.FailOrExceptionMessage
        Return String.Join(",", result.Result.Items.Select(Function(i) i.MediaId))
    End Function

    ''' <summary>A mass change of the items by task, the user allowed to write ids 1-100: "started" or "refused: why" (starting a task needs the engine's WPF dispatcher, which Mono lacks).</summary>
    Public Function MassChange(connectionId As String, ParamArray mediaIds() As Integer) As String
        RemoteConnectionManager.GetFromSessionId(connectionId).MyriadUser.MyriadPermissions.MediaItems.WriteRanges = New List(Of MyriadPermissions.MediaItemsWriteRange) From {New MyriadPermissions.MediaItemsWriteRange With {.StartMediaId = 1, .EndMediaId = 100}}
        Dim result = Hub(connectionId).MassChangeMediaByTask(1, New Media.MassChange.MassChangeMediaParams With {.MediaIds = mediaIds.ToList}, 0).Result
        Return If(result.Success, "started", "refused: " & result.FailOrExceptionMessage)
    End Function

    Public Function ReadMediaItems(connectionId As String, mediaId As Integer) As String
        Dim result = Hub(connectionId).ReadMediaItems(New List(Of Integer) From {mediaId}, False, GaldeLio.MyriadCore6.MediaItemAdditionalInfoEnum.None).Result
        If Not result.Success Then Return "failed: " & result.FailOrExceptionMessage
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
        Dim location = database.RegisterLocationAsync(New RegisterLocationParams("127.0.0.1", LocationInfo.SoftwareTypeEnum.AutoImporter6, "6", Nothing, "Part005")).Result
        If Not throughHub Then
            Dim stored As New ImporterGroups.ImporterGroup(database) With {.GroupName = name, .LocationId = location.Result}
            database.ImporterGroupStorage.WriteImporterGroupAsync(stored).Wait()
            Return stored.Reference
        End If
        Dim newGroup = Hub(connectionId).GetNewImporterGroup().Result
        If newGroup.Result Is Nothing Then Throw New InvalidOperationException(newGroup.FailOrExceptionMessage)
        Dim group = newGroup.Result
        group.GroupName = name
        group.LocationId = location.Result
        Dim written = Hub(connectionId).WriteImporterGroup(group).Result
        If Not written.Success Then Throw New InvalidOperationException(written.FailOrExceptionMessage)
        Return written.Result
    End Function

    ''' <summary>The hub's answer as "Result message".</summary>
    Public Function StartImporterGroup(connectionId As String, reference As Integer) As String
        Dim result = Hub(connectionId).StartImporterGroup(reference).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    Public Function StopImporterGroup(connectionId As String, reference As Integer) As String
        Dim result = Hub(connectionId).StopImporterGroup(reference).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

End Class
