Imports System.IO
Imports GaldeLio.Directory6
Imports Xunit
Imports ServiceSettings = GaldeLio.MyriadServiceSettings6.ManagementServiceSettings
Imports ServiceSideSettings = DrasaRix.MyriadManagementSvc6.ManagementServiceSettings
Imports Svc = GaldeLio.MyriadServiceSettings6.ServiceMethods

''' <summary>
''' Part 006, the settings program: what runs without WPF. Its ManagementServiceSettings writes the
''' profile's ManagementServiceSettings.xml, the file the management service (part 008) reads at
''' start; its ServiceMethods start and stop that service through the Windows service manager; its
''' windows' directory calls make the Administrator contact.
''' </summary>
Public Class Part006SettingsTests

    Private Shared Function NewProfileName() As String
        Return "Part006-" & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    Private Shared Sub DeleteProfileFolder(settingsFileName As String)
        Dim folder = Path.GetDirectoryName(settingsFileName)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub SettingsSavedByTheSettingsProgramAreWhatTheServiceReads()
        Dim written As New ServiceSettings
        written.LoadProfile(NewProfileName())
        Try
            written.InitialDatabase = "Part006Db"
            written.PlayoutStationId = 4
            written.StartPlayoutDaemon = True
            written.StartPlayoutLogPlaying = False
            written.StartResDaemon = True
            written.StartOcpDaemon = True
            written.OcpStationIds = New List(Of Integer) From {3, 7}
            written.EnableManualMyriadTaskStart = True
            Assert.True(written.SaveProfile().Success)

            Dim read As New ServiceSideSettings
            Assert.True(read.LoadProfile(written.ProfileName).Success)

            Assert.Equal(written.GetSettingsFilename(), read.GetSettingsFilename())
            Assert.Equal("Part006Db", read.InitialDatabase)
            Assert.Equal(4, read.PlayoutStationId)
            Assert.True(read.StartPlayoutDaemon)
            Assert.False(read.StartPlayoutLogPlaying)
            Assert.True(read.StartResDaemon)
            Assert.False(read.StartAutoImporterDaemon)
            Assert.True(read.StartOcpDaemon)
            Assert.Equal({3, 7}, read.OcpStationIds)
            Assert.True(read.EnableManualMyriadTaskStart)
        Finally
            DeleteProfileFolder(written.GetSettingsFilename())
        End Try
    End Sub

    <Fact>
    Public Sub SettingsUnderTheOldFileNameAreTakenOverAndKeptUnderTheNewName()
        Dim probe As New ServiceSettings
        probe.LoadProfile(NewProfileName())
        Dim newFile = probe.GetSettingsFilename()
        Try
            Dim oldFile = Path.Combine(Path.GetDirectoryName(newFile), "PlayoutManagementServiceSettings.xml")
            File.WriteAllText(oldFile, "<serviceSettings><startup><initialDatabase>OldDb</initialDatabase></startup><daemons><startOcp>true</startOcp><ocpStationIds></ocpStationIds></daemons></serviceSettings>")

            Dim settings As New ServiceSettings
            Assert.True(settings.LoadProfile(probe.ProfileName).Success)
            Assert.False(File.Exists(oldFile))
            Assert.True(File.Exists(newFile))
            Assert.Equal("OldDb", settings.InitialDatabase)
            ' An empty station list loads as the single station 0.
            Assert.Equal({0}, settings.OcpStationIds)

            settings.InitialDatabase = "NewDb"
            Assert.True(settings.SaveProfile().Success)
            Dim read As New ServiceSideSettings
            read.LoadProfile(probe.ProfileName)
            Assert.Equal("NewDb", read.InitialDatabase)
        Finally
            DeleteProfileFolder(newFile)
        End Try
    End Sub

    <Fact>
    Public Async Function TheAdministratorTheSettingsProgramMakesIsInTheDirectorysAdministratorsGroup() As Task
        ' The directory calls with which the program's windows (WPF, not run here) make the
        ' Administrator contact: MainWindow's Set Administrator Password and the new-station start.
        Dim directoryDB As New DirectoryDatabase(New ProductInfo("PlayoutSettings", "SETUP", "Part006", 0))
        Assert.True(Await directoryDB.OpenDatabaseAsync(directoryDB.DatabaseName, DirectoryDatabase.AutoCreateEnum.CreateDefaultDirectory, False))
        Dim administrator As New GaldeLio.MyriadDatabaseCore6.MyriadUser With {.Name = "Administrator", .LoginName = "Administrator", .AllowLogin = True}
        Dim securityGroups = Await directoryDB.ReadSecurityGroupsByNameAsync("Admin", True)
        If securityGroups IsNot Nothing AndAlso securityGroups.Any Then administrator.SecurityGroup = securityGroups.FirstOrDefault.Reference
        Assert.True(Await directoryDB.WriteContactAsync(administrator, False))

        Dim reference = (Await directoryDB.ReadContactByLoginNameAsync("Administrator", False)).SecurityGroup
        Assert.Equal({"Administrators"}, (Await directoryDB.ReadSecurityGroupsAsync(True)).Where(Function(g) g.Reference = reference).Select(Function(g) g.Name))
    End Function

    <Fact>
    Public Async Function ServiceStartWithoutAServiceManagerEndsFalseWithoutThrowing() As Task
        ' Mono has no Windows service manager: every ServiceController call throws. The menu
        ' handlers await these calls in Async Subs, so an escaping exception would end the program.
        Dim started = Await Svc.StartServiceAsync(Svc.MYRIAD_MANAGEMENT_SERVICE_NAME, 1000, True, "Profile1")
        Assert.False(started)
        Svc.StopService(Svc.MYRIAD_MANAGEMENT_SERVICE_NAME, 1000, True)
        Await Svc.RestartServiceAsync(Svc.MYRIAD_MANAGEMENT_SERVICE_NAME, 1000, True, "Profile1")
    End Function

End Class
