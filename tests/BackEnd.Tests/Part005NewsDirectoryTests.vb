Imports System.IO
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadRemote6.Serverd
Imports Xunit

''' <summary>
''' Part 005's directory, news and tasks jobs through the hub as a logged-in session runs them:
''' the program's Application, engine and directory made as Part005Host makes them (in an application
''' domain of their own), a signed-in session given its open station as OpenStation gives it once
''' the station enabler check has passed.
''' </summary>
Public Class Part005NewsDirectoryTests
    Implements IDisposable

    Private ReadOnly _Domain As AppDomain
    Private ReadOnly _Host As Part005NewsDirectoryHost

    Public Sub New()
        _Domain = AppDomain.CreateDomain("part005-newsdir-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part005NewsDirectoryHost).Assembly.FullName, GetType(Part005NewsDirectoryHost).FullName), Part005NewsDirectoryHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub AContactWrittenThroughTheHubIsReadBack()
        Assert.True(_Host.SignInToStation("manager-session", "presenter", "on air"))

        Dim written = _Host.WriteContact("manager-session", "Jane Smith")

        Assert.True(written > 0, "the contact was not written")
        Assert.Equal("Jane Smith", _Host.ReadContactName("manager-session", written))
    End Sub

    <Fact>
    Public Sub AContactWriteWithoutThePermissionToEditUsersIsRefused()
        Assert.True(_Host.SignInToStation("reporter-session", "reporter", "news"))

        Dim refusal = _Host.WriteContactRefusal("reporter-session", "John Smith")

        Assert.Contains("permissions to edit users", refusal)
        Assert.False(_Host.DirectoryHasContact("John Smith"), "a refused contact was written")
    End Sub

    <Fact>
    Public Sub APasswordWrittenThroughTheUserParametersSignsInAndTheOldOneNoLongerDoes()
        Assert.True(_Host.SignInToStation("manager-session", "presenter", "on air"))

        Assert.Equal("True", _Host.WriteUserParametersWithPassword("manager-session", "reporter", "late news"))

        Assert.True(_Host.SignInToStation("reporter-session", "reporter", "late news"))
        Assert.False(_Host.SignInToStation("old-password-session", "reporter", "news"))
    End Sub

    <Fact>
    Public Sub TheRegisteredApplicationAreasAndEventsAreThoseTheHubsEventsWereGiven()
        Assert.True(_Host.SignInToStation("manager-session", "presenter", "on air"))
        Assert.True(_Host.SignInToStation("reporter-session", "reporter", "news"))
        _Host.ReportClientVersionThenSignOut("manager-session", "reporter-session")

        Assert.Equal("0,201", _Host.RegisteredApplicationAreas("manager-session"))
        Assert.Equal("0 | 1", _Host.RegisteredEvents("manager-session", 0))
        Assert.Equal("12", _Host.RegisteredEvents("manager-session", 201))
    End Sub

    <Fact>
    Public Sub SecurityGroupsWrittenByAUserWhoMayEditDatabaseSettingsButNotUsersAreRefused()
        _Host.AddAUserWhoMayEditDatabaseSettingsOnly("scheduler", "plans")
        Assert.True(_Host.SignInToStation("scheduler-session", "scheduler", "plans"))

        Dim answer = _Host.RenameTheLastSecurityGroup("scheduler-session", "Producers")

        Assert.StartsWith("False ", answer)
        Assert.Contains("permissions to edit users", answer)
        Assert.EndsWith("| Administrators,Schedulers", answer)
    End Sub

    <Fact>
    Public Sub RemovingAllFinishedTasksIsRefusedToAUserWhoMayNotEditDatabaseSettings()
        Assert.True(_Host.SignInToStation("manager-session", "presenter", "on air"))
        Assert.True(_Host.SignInToStation("reporter-session", "reporter", "news"))

        Assert.Equal("True ", _Host.RemoveAllFinishedTasks("manager-session"))
        Assert.StartsWith("False ", _Host.RemoveAllFinishedTasks("reporter-session"))
    End Sub

    ' A task added through the hub (CreateAutoRemovingTestTask) reaches the engine's TaskAdded
    ' handler, which calls the WPF dispatcher's Invoke(Action): Mono's WindowsBase does not implement
    ' it, so adding runs on Windows only. The lookups and cancelling run here.
    <Fact>
    Public Sub ATaskTheTaskManagerDoesNotHoldIsNeitherListedNorCancelled()
        Assert.True(_Host.SignInToStation("manager-session", "presenter", "on air"))
        Dim unknown = Guid.NewGuid

        Assert.False(_Host.TaskIsListed("manager-session", unknown))
        Assert.Equal("FalseTask not found errror", _Host.CancelTask("manager-session", unknown))
        Assert.Null(_Host.TaskStatus("manager-session", unknown))
    End Sub

    <Fact>
    Public Sub SearchingBulletinsOnAServerThatUsesNoNewsDatabaseAnswersSoUnderBothNames()
        Assert.True(_Host.SignInToStation("manager-session", "presenter", "on air"))

        Assert.Equal("False RES not configured to use myriad news database | False RES not configured to use myriad news database", _Host.SearchNewsBulletins("manager-session"))
    End Sub

    <Fact>
    Public Sub ANewsSourceWhoseDatabaseWriteFailsLeavesNoCopiedConfigurationSoAddingItAgainFailsTheSameWay()
        Assert.True(_Host.SignInToTheNewsDatabase("manager-session"))

        Dim first = _Host.AddNewsSourceFromTemplate("manager-session", "Local Weather")
        Dim again = _Host.AddNewsSourceFromTemplate("manager-session", "Local Weather")

        Assert.StartsWith("0 ", first)
        Assert.Equal(first, again)
    End Sub

End Class

''' <summary>Part005Host's program with a user who may not edit users, and the hub calls these tests make.</summary>
Public Class Part005NewsDirectoryHost
    Inherits Part005Host

    Public Sub New()
        MyBase.New()
        ' The profile's shared settings (the users' preference files live under its folders), as the start loads them.
        Dim profileFolder = Path.Combine(Path.GetTempPath(), "Part005NewsDirectory-" & Guid.NewGuid.ToString("N"))
        Dim settings As New GaldeLio.MyriadDatabaseCore6.SharedSettings
        settings.FileLocations.Users = Path.Combine(profileFolder, "Users")
        DirectCast(Windows.Application.Current, GaldeLio.MyriadRemote6.Serverd.Application).SharedSettings = settings
        ' Beside the administrator, a user in no security group, whom the directory grants nothing.
        DirectoryDatabase.Current.WriteContactAsync(New Contact With {
            .Name = "Reporter", .LoginName = "reporter", .AllowLogin = True, .PasswordMd5 = DirectoryShared.CreateMd5Hash("news")}, True).Wait()
    End Sub

    Private Shared Function HubFor(connectionId As String) As ConnectionSr
        Return New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}
    End Function

    ''' <summary>
    ''' Signs the user in for the session through the hub's login and opens station 1 for it as
    ''' OpenStation does once the station enabler check has passed. The station's features are then
    ''' worked out from the server's own (which give user management), the enabler stand-in giving none.
    ''' </summary>
    Public Function SignInToStation(connectionId As String, userName As String, password As String) As Boolean
        If Not Login(connectionId, userName, password).StartsWith("True") Then Return False
        Dim connection = RemoteConnectionManager.GetFromSessionId(connectionId)
        RemoteEditEngine.Current.EnabledFeatures.UserManagement = True
        connection.StationId = 1
        GetType(RemoteConnection).GetMethod("UpdateConnectionEnabledFeatures", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(connection, {Nothing})
        Return True
    End Function

    Public Function WriteContact(connectionId As String, name As String) As Integer
        Return HubFor(connectionId).WriteContact(New Contact With {.Name = name}).Result.Result
    End Function

    Public Function WriteContactRefusal(connectionId As String, name As String) As String
        Return HubFor(connectionId).WriteContact(New Contact With {.Name = name}).Result.FailOrExceptionMessage
    End Function

    ''' <summary>Writes the user's parameters holding the password's hash through the hub, sealed with the session as a client seals them: "Result message".</summary>
    Public Function WriteUserParametersWithPassword(connectionId As String, loginName As String, password As String) As String
        Dim params As New DirectoryDatabase.UserParameters With {.Reference = DirectoryDatabase.Current.ReadContactByLoginNameAsync(loginName, True).Result.Reference, .MetaChecksum1 = DirectoryShared.CreateMd5Hash(password)}
        Dim result = HubFor(connectionId).WriteUserParameters(New GaldeLio.Common6.Simple3Des(connectionId).EncryptData(Newtonsoft.Json.JsonConvert.SerializeObject(params))).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}".Trim
    End Function

    Public Function ReadContactName(connectionId As String, reference As Integer) As String
        Return HubFor(connectionId).ReadContact(reference).Result.Result?.Name
    End Function

    Public Function DirectoryHasContact(name As String) As Boolean
        Return DirectoryDatabase.Current.ReadFilteredContactsAsync(New FilterContactsParams With {.SearchText = name}, True).Result.Count > 0
    End Function

    ''' <summary>The first session reports its client's version through the hub; the second signs out through it.</summary>
    Public Sub ReportClientVersionThenSignOut(reportingId As String, leavingId As String)
        HubFor(reportingId).ReportClientVersion("Myriad Anywhere", "6.0")
        HubFor(leavingId).Logout()
    End Sub

    Public Function RegisteredApplicationAreas(connectionId As String) As String
        Dim result = HubFor(connectionId).ReadRegisteredApplicationAreas().Result
        Return If(result.Success, String.Join(",", result.Result.Select(Function(a) a.Key)), result.FailOrExceptionMessage)
    End Function

    ''' <summary>The area's events as the hub lists them, by id.</summary>
    Public Function RegisteredEvents(connectionId As String, applicationAreaId As Integer) As String
        Dim result = HubFor(connectionId).ReadRegisteredEvents(applicationAreaId).Result
        Return If(result.Success, String.Join(" | ", result.Result.Select(Function(e) e.Key)), result.FailOrExceptionMessage)
    End Function

    ''' <summary>Beside the directory's Administrators group, a group granting only the database settings permission, with the user in it.</summary>
    Public Sub AddAUserWhoMayEditDatabaseSettingsOnly(loginName As String, password As String)
        Dim groups = DirectoryDatabase.Current.ReadSecurityGroupsAsync(True).Result
        Dim schedulers As New SecurityGroup With {.Reference = 2, .Name = "Schedulers"}
        schedulers.Permissions.Items.Add("General.CanEditDatabaseSettings")
        groups.Add(schedulers)
        DirectoryDatabase.Current.WriteSecurityGroupsAsync(groups).Wait()
        DirectoryDatabase.Current.WriteContactAsync(New Contact With {
            .Name = loginName, .LoginName = loginName, .AllowLogin = True, .SecurityGroup = 2, .PasswordMd5 = DirectoryShared.CreateMd5Hash(password)}, True).Wait()
    End Sub

    ''' <summary>
    ''' Writes the directory's security groups back through the hub with the last one renamed, on a session whose station
    ''' may be administered remotely (as OpenStation leaves it once the enabler check has passed); answers "Result message |
    ''' the directory's group names".
    ''' </summary>
    Public Function RenameTheLastSecurityGroup(connectionId As String, newName As String) As String
        RemoteConnectionManager.GetFromSessionId(connectionId).CanRemoteAdminister = True
        Dim groups = DirectoryDatabase.Current.ReadSecurityGroupsAsync(True).Result.Select(Function(g) New SecurityGroup With {.Reference = g.Reference, .Name = g.Name, .Permissions = g.Permissions}).ToList()
        groups.Last.Name = newName
        Dim result = HubFor(connectionId).WriteSecurityGroups(groups, Nothing).Result
        Return $"{result.Result} {result.FailOrExceptionMessage} | {String.Join(",", DirectoryDatabase.Current.ReadSecurityGroupsAsync(True).Result.Select(Function(g) g.Name))}"
    End Function

    Public Function RemoveAllFinishedTasks(connectionId As String) As String
        Dim result = HubFor(connectionId).RemoveAllFinishedTasks().Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    Public Function TaskIsListed(connectionId As String, taskGuid As Guid) As Boolean
        Return HubFor(connectionId).GetTaskByGuid(taskGuid).Result.Result IsNot Nothing
    End Function

    Public Function CancelTask(connectionId As String, taskGuid As Guid) As String
        Dim result = HubFor(connectionId).CancelTask(taskGuid).Result
        Return $"{result.Result}{result.FailOrExceptionMessage}"
    End Function

    Public Function TaskStatus(connectionId As String, taskGuid As Guid) As String
        Return HubFor(connectionId).GetTaskStatus(taskGuid).Result.Result?.Status.ToString
    End Function

    ''' <summary>The hub's bulletin search and its older name for the session: "Success message | Success message".</summary>
    Public Function SearchNewsBulletins(connectionId As String) As String
        Dim search = HubFor(connectionId).SearchNewsBulletins(New GaldeLio.MyriadDatabaseCore6.News.Stories.SearchStoriesParams).Result
        Dim infos = HubFor(connectionId).ReadNewsBulletinInfos(New GaldeLio.MyriadDatabaseCore6.News.Stories.SearchStoriesParams).Result
        Return $"{search.Success} {search.FailOrExceptionMessage} | {infos.Success} {infos.FailOrExceptionMessage}"
    End Function

    ''' <summary>
    ''' Signs the presenter in to station 1 with Myriad News on a server set to use a v6 news database, opens the session's
    ''' database through the hub, and gives the session its news database as OpenNewsDatabase makes it (opening it needs SQL Server).
    ''' </summary>
    Public Function SignInToTheNewsDatabase(connectionId As String) As Boolean
        _App.RemoteEditServerSettings.UseNewsDatabase = True
        _App.SharedSettings.FileLocations.News = Path.Combine(Path.GetTempPath(), "Part005News-" & Guid.NewGuid.ToString("N"))
        RemoteEditEngine.Current.EnabledFeatures.News = True
        OpenDatabase("Part005News")
        If Not SignInToStation(connectionId, "presenter", "on air") OrElse Not HubFor(connectionId).OpenDatabase(Nothing).Result.Result Then Return False
        Dim connection = RemoteConnectionManager.GetFromSessionId(connectionId)
        connection.MyriadNewsDatabase = New GaldeLio.MyriadNewsDatabaseCore6.Database.NewsDatabase(Nothing, _App.SharedSettings.FileLocations) With {
            .CurrentUser = connection.MyriadUser, .MyriadDatabase = connection.MyriadDatabase, .SharedSettings = _App.SharedSettings}
        Return True
    End Function

    ''' <summary>Adds a source of the name, without a configuration of its own, through the hub from a template saved among the news sources: "reference message".</summary>
    Public Function AddNewsSourceFromTemplate(connectionId As String, name As String) As String
        Dim sources = Directory.CreateDirectory(Path.Combine(_App.SharedSettings.FileLocations.News, "Sources")).FullName
        File.WriteAllText(Path.Combine(sources, "Weather.xml"), "<configuration><title>Weather</title></configuration>")
        Dim template As New GaldeLio.MyriadNewsDatabaseCore6.Sources.SourceTemplateInfo("Weather", "Weather.xml", GaldeLio.MyriadDatabaseCore6.NewsTemplateLocationTypeEnum.Existing)
        Dim result = HubFor(connectionId).AddNewsSource(template, New GaldeLio.MyriadNewsDatabaseCore6.Sources.NewsSource With {.Name = name, .Configuration = Nothing}).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

End Class
