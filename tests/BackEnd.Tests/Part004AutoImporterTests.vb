Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Threading
Imports System.Web.Http
Imports System.Web.Http.Dispatcher
Imports GaldeLio.MyriadAutoImporter6d.AutoImporter
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports Newtonsoft.Json.Linq
Imports Owin
Imports Xunit

''' <summary>
''' Part 004, the auto-importer: its engine loads the importer groups of the stand-in database
''' (writing the first-run defaults), and its Web API (the part's StartupWebApp configuration, served
''' in memory by Web API's HttpServer) starts, stops and checks those groups and refuses a shutdown
''' request with the wrong key. The engine reads the running program's settings through
''' My.Application, so the tests make the part's Application object as its start does.
''' </summary>
Public Class Part004AutoImporterTests
    Implements IDisposable

    Private Const WriteKey As String = "part004-write-key"
    Private Const LocationId As Integer = 7

    Private Shared ReadOnly _AppLock As New Object
    Private Shared _App As GaldeLio.MyriadAutoImporter6d.Application

    ''' <summary>The program's Application object (one per process, as in WPF), with the settings its start would have loaded.</summary>
    Private Shared Function App() As GaldeLio.MyriadAutoImporter6d.Application
        SyncLock _AppLock
            If _App Is Nothing Then
                _App = New GaldeLio.MyriadAutoImporter6d.Application()
                _App.SharedSettings = New SharedSettings With {.ProfileName = "Profile1", .LocationId = LocationId}
                _App.LoggingBasePath = IO.Path.Combine(IO.Path.GetTempPath(), "Part004Logs")
            End If
            Return _App
        End SyncLock
    End Function

    ''' <summary>A newly opened stand-in database of its own name, and the engine set up on it as the program's start does.</summary>
    Private Shared Function StartEngineOn(databaseName As String) As MyriadDatabase
        App()
        Dim database As New MyriadDatabase(Nothing, New SharedSettings.FileLocationsClass, Nothing)
        database.OpenDatabaseAsync($"{databaseName}-{Guid.NewGuid():N}", "Data Source=(local)", New OpenDatabaseParams(True, True)).Wait()
        AutoImportEngine.Current.Init(database, App.LoggingBasePath, True)
        Return database
    End Function

    Private Shared Function StoredGroups(database As MyriadDatabase) As List(Of ImporterGroup)
        Return database.ImporterGroupStorage.ReadImporterGroupsAsync(LocationId).Result
    End Function

    Private Shared Function NewGroup(database As MyriadDatabase, name As String, enabled As Boolean, Optional locationId As Integer = 0) As ImporterGroup
        Return New ImporterGroup(database) With {.GroupName = name, .IsEnabled = enabled, .LocationId = locationId,
                                                 .Settings = New GroupSettings With {.FileSourcePath = "C:\Import\" & name}}
    End Function

    Private ReadOnly _ProgramHomes As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each home In _ProgramHomes.Where(Function(h) IO.Directory.Exists(h))
            IO.Directory.Delete(home, True)
        Next
    End Sub

    ''' <summary>
    ''' Runs the program (its WPF host on the test runs' WPF stand-in) with its own data folder, and
    ''' answers its exit code, its console output and that folder.
    ''' </summary>
    Private Function RunProgram(arguments As String) As Tuple(Of Integer, String, String)
        Dim home = IO.Path.Combine(IO.Path.GetTempPath(), "part004-" & Guid.NewGuid().ToString("N"))
        _ProgramHomes.Add(home)
        Dim info As New ProcessStartInfo("mono", $"""{IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MyriadAutoImporter6d.exe")}"" {arguments}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables("XDG_DATA_HOME") = IO.Path.Combine(home, ".local", "share")
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return Tuple.Create(p.ExitCode, output, IO.Path.Combine(home, ".local", "share", "GaldeLio", "Myriad v6"))
        End Using
    End Function

    <Fact>
    Public Sub StartOpensTheNamedDatabaseAndEndsAtTheLicenceCheck()
        Dim run = RunProgram("/Profile=Studio /Database=Myriad")

        ' 59: DatabaseOpenFailed, the code for "no station has the AutoImporter feature enabled".
        Assert.Equal(59, run.Item1)
        Assert.Contains("Opening database Myriad...", run.Item2)
        Assert.Contains("Auto importer not enabled in any station enablers for this database", run.Item2)
        Assert.DoesNotContain("Found enabled importer groups", run.Item2)
        ' The refused database is not kept as the one to open next time.
        Dim settings = XDocument.Load(IO.Path.Combine(run.Item3, "Studio", "AutoImporterSettings.xml"))
        Assert.Equal("", settings.Root.Element("startup").Element("initialDatabase").Value)
    End Sub

    <Fact>
    Public Sub StartWithoutADatabaseNamedOrSavedEndsBeforeOpeningOne()
        Dim run = RunProgram("/Profile=Studio")

        ' 52: NoDatabaseSelected; the stand-in server lists no playout database to fall back on.
        Assert.Equal(52, run.Item1)
        Assert.Contains("No database specified, could not determine correct database", run.Item2)
        Assert.DoesNotContain("Opening database", run.Item2)
    End Sub

    <Fact>
    Public Sub FirstLoadWritesTheSixDefaultGroupsDisabledAndOnlyOnce()
        Dim database = StartEngineOn("AutoImporterFirstRun")

        Assert.True(AutoImportEngine.Current.LoadSettingsAsync(True).Result)

        Dim stored = StoredGroups(database)
        Assert.Equal({"Songs", "Links", "Adverts", "Radio News Hub (News)", "Example media file import group", "Example transport file importer group"},
                     stored.Select(Function(g) g.GroupName).ToArray())
        Assert.Equal({"C:\Myriad\Import\Songs", "C:\Myriad\Import\Links", "C:\Myriad\Import\Adverts"},
                     stored.Take(3).Select(Function(g) g.Settings.FileSourcePath).ToArray())
        Assert.Equal({DestinationTypeEnum.Song, DestinationTypeEnum.Link, DestinationTypeEnum.Advert, DestinationTypeEnum.News, DestinationTypeEnum.Media, DestinationTypeEnum.Media},
                     stored.Select(Function(g) g.Settings.DestinationMediaItemType).ToArray())
        Dim news = stored(3)
        Assert.Equal(GroupSettings.SourceFileSelectionTypeEnum.SpecificFile, news.Settings.SourceFileSelectionType)
        Assert.Equal("news.mp3", news.Settings.SpecificSourceFilename)
        Assert.Equal("Imported at <CURRENTDATETIME>", news.Settings.OverrideItemDescription)
        Assert.True(stored(5).Settings.ResetTransportFileItemType)
        ' Without a cloud station the defaults are written switched off, so none of them runs.
        Assert.All(stored, Sub(g) Assert.False(g.IsEnabled))
        Assert.Empty(AutoImportEngine.Current.Groups)

        ' Once the database holds groups, a reload writes no defaults again.
        Assert.True(AutoImportEngine.Current.LoadSettingsAsync(True).Result)
        Assert.Equal(6, StoredGroups(database).Count)
    End Sub

    <Fact>
    Public Sub LoadKeepsTheEnabledGroupsOfThisLocationAndOfAllLocations()
        Dim database = StartEngineOn("AutoImporterLoad")
        For Each group In {NewGroup(database, "Shared", True), NewGroup(database, "Here", True, LocationId),
                           NewGroup(database, "Elsewhere", True, LocationId + 1), NewGroup(database, "Off", False)}
            Assert.True(database.ImporterGroupStorage.WriteImporterGroupAsync(group).Result.Result)
        Next

        Assert.True(AutoImportEngine.Current.LoadSettingsAsync(True).Result)

        Assert.Equal({"Shared", "Here"}, AutoImportEngine.Current.Groups.Select(Function(g) g.GroupName).ToArray())
    End Sub

    <Fact>
    Public Sub LoadWithoutADatabaseFails()
        App()
        AutoImportEngine.Current.Init(Nothing, App.LoggingBasePath, True)

        Assert.False(AutoImportEngine.Current.LoadSettingsAsync(True).Result)
    End Sub

    ''' <summary>The part's Web API, configured by its own StartupWebApp and served in memory.</summary>
    Private Shared Function PartApi() As HttpMessageInvoker
        Return InMemoryApi.Create(GetType(AutoImportEngine).Assembly, "GaldeLio.MyriadAutoImporter6d.Connections.StartupWebApp")
    End Function

    Private Shared Function Send(api As HttpMessageInvoker, method As HttpMethod, pathAndQuery As String, Optional apiKey As String = WriteKey) As HttpResponseMessage
        Dim request As New HttpRequestMessage(method, "http://localhost:9180/api/" & pathAndQuery)
        If apiKey IsNot Nothing Then request.Headers.Add(AuthorizeByApiKeyAttribute.ApiKeyHeaderName, apiKey)
        ' Web API shows a failure's details to local callers only; this caller is in the same process.
        request.Properties("MS_IsLocal") = New Lazy(Of Boolean)(Function() True)
        ' A host starts each request anonymous; in memory the caller's thread principal (which other
        ' code in this process may have set to the signed-in user) would carry over.
        System.Threading.Thread.CurrentPrincipal = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(""), Nothing)
        Return api.SendAsync(request, CancellationToken.None).Result
    End Function

    Private Shared Function Post(api As HttpMessageInvoker, pathAndQuery As String, Optional apiKey As String = WriteKey) As JObject
        Dim response = Send(api, HttpMethod.Post, pathAndQuery, apiKey)
        Dim body = response.Content.ReadAsStringAsync().Result
        Assert.True(response.StatusCode = HttpStatusCode.OK, $"{response.StatusCode}: {body}")
        Return JObject.Parse(body)
    End Function

    <Fact>
    Public Sub ApiStartsStopsAndChecksTheEnginesGroups()
        Dim database = StartEngineOn("AutoImporterApi")
        database.ImporterGroupStorage.WriteImporterGroupAsync(NewGroup(database, "Songs", True)).Wait()
        AutoImportEngine.Current.LoadSettingsAsync(True).Wait()
        Dim group = AutoImportEngine.Current.Groups.Single()
        group.InitialiseGroupAsync(group.GetLogPath(App.LoggingBasePath)).Wait()
        ' The part gives the key check no key on start, and part 005's hub sends these calls with none.
        Try
            Using api = PartApi()
                Assert.True(Post(api, $"AutoImporter/StopImporterGroup?reference={group.Reference}", Nothing).Value(Of Boolean)("Result"))
                Assert.False(group.IsEnabled)
                Assert.Equal(ImporterGroup.StatusEnum.Stopped, group.Status)
                ' A stopped group is not checked.
                Assert.False(Post(api, $"AutoImporter/CheckNow?reference={group.Reference}", Nothing).Value(Of Boolean)("Result"))
                Assert.Equal(Date.MinValue, group.LastCheckedDateUtc)

                Assert.True(Post(api, $"AutoImporter/StartImporterGroup?reference={group.Reference}", Nothing).Value(Of Boolean)("Result"))
                Assert.True(group.IsEnabled)
                Assert.Equal(ImporterGroup.StatusEnum.Waiting, group.Status)

                Assert.True(Post(api, $"AutoImporter/CheckNow?reference={group.Reference}", Nothing).Value(Of Boolean)("Result"))
                Assert.NotEqual(Date.MinValue, group.LastCheckedDateUtc)
                Assert.Contains(AutoImportEngine.Current.SharedLogging.Items, Function(i) i.Text = "Remote request to check Group 'Songs'")
            End Using
        Finally
            group.ShutdownGroup()
        End Try
    End Sub

    <Fact>
    Public Sub ApiRefusesUnknownGroupsBadReferencesAndCallersWithoutAWriteKey()
        Dim database = StartEngineOn("AutoImporterApiRefusals")
        database.ImporterGroupStorage.WriteImporterGroupAsync(NewGroup(database, "Songs", True)).Wait()
        AutoImportEngine.Current.LoadSettingsAsync(True).Wait()
        Dim reference = AutoImportEngine.Current.Groups.Single().Reference
        AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Add(WriteKey)
        AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Add("part004-read-key")
        Try
            Using api = PartApi()
                Dim unknown = Post(api, $"AutoImporter/StartImporterGroup?reference={reference + 1}")
                Assert.False(unknown.Value(Of Boolean)("Result"))
                Assert.Equal("Importer group not found error", unknown.Value(Of String)("ErrorMessage"))
                Dim zero = Post(api, "AutoImporter/StopImporterGroup?reference=0")
                Assert.False(zero.Value(Of Boolean)("Result"))
                Assert.Equal("Invalid group reference error", zero.Value(Of String)("ErrorMessage"))

                ' Once keys are given, a call with no key or only a read key is refused.
                Assert.Equal(HttpStatusCode.Unauthorized, Send(api, HttpMethod.Post, $"AutoImporter/StopImporterGroup?reference={reference}", Nothing).StatusCode)
                Assert.Equal(HttpStatusCode.Unauthorized, Send(api, HttpMethod.Post, $"AutoImporter/StopImporterGroup?reference={reference}", "part004-read-key").StatusCode)
                Assert.True(AutoImportEngine.Current.Groups.Single().IsEnabled)
            End Using
        Finally
            AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Remove(WriteKey)
            AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Remove("part004-read-key")
        End Try
    End Sub

    <Fact>
    Public Sub RequestShutdownRefusesAWrongValidationKey()
        Dim database = StartEngineOn("AutoImporterShutdown")
        App.MyriadDatabase = database

        Using api = PartApi()
            Dim response = Send(api, HttpMethod.Get, "Application/RequestShutdown?validationKey=not-the-key", Nothing)

            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Dim result = JObject.Parse(response.Content.ReadAsStringAsync().Result)
            Assert.False(result.Value(Of Boolean)("Result"))
            Assert.Equal("Invalid validation key", result.Value(Of String)("ErrorMessage"))
        End Using
        ' Shutdown would have closed the database and let it go.
        Assert.Same(database, App.MyriadDatabase)
        Assert.True(database.IsOpen)
    End Sub

End Class
