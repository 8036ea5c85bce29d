Imports System.IO
Imports System.Xml.Linq
Imports GaldeLio.AudioMonitorCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutMonitor6
Imports GaldeLio.MyriadRemote6.Core
Imports Xunit

''' <summary>
''' Part 007, the status monitor: its settings (Monitor.Settings), kept in MonitorSettings.xml in
''' the profile's local files folder. Each test uses a profile of its own and removes its folder.
''' </summary>
Public Class Part007SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for every test and disposes it afterwards, so each test gets a
    ''' fresh profile name and its own folder.
    ''' </summary>
    Private ReadOnly _ProfileName As String = "Part007-" & Guid.NewGuid().ToString("N")

    Private ReadOnly Property ProfileFolder As String
        Get
            ' The folder is derived from the profile name for version 6 and holds
            ' MonitorSettings.xml.
            Return MediaEngCoreShared.GetMyriadLocalFilesDirectory(_ProfileName, MediaEngCoreShared.MyriadVersionEnum.v6)
        End Get
    End Property

    <Fact>
    Public Sub FirstRunFindsNoSettingsKeepsTheDefaultsAndCanSaveThem()
        Dim settings As New Monitor.Settings

        ' LoadProfile returns False when no settings file exists yet, and every setting keeps its
        ' default.
        Assert.False(settings.LoadProfile(_ProfileName, True))

        Assert.Equal(ApplicationTypeEnum.Playout, settings.PlayoutConnectionSettings.ApplicationType)
        Assert.Equal(ApplicationTypeEnum.RES, settings.ResConnectionSettings.ApplicationType)
        Assert.Equal(ApplicationTypeEnum.RES, settings.SecondaryResConnectionSettings.ApplicationType)
        Assert.Equal(ApplicationTypeEnum.ManagementService, settings.ManagementServiceConnectionSettings.ApplicationType)
        Assert.Equal("localhost", settings.PlayoutConnectionSettings.NetworkName)
        Assert.True(settings.IsAudioMonitorEnabled)
        Assert.Equal("Myriad", settings.AudioMonitorSettings.DefaultCaption)
        ' The settings file is MonitorSettings.xml directly inside the profile folder.
        Assert.Equal(Path.Combine(ProfileFolder, "MonitorSettings.xml"), settings.GetSettingsFilename())
        ' Saving creates the folder and the file on a first run.
        Assert.True(settings.SaveProfile())
        Assert.True(File.Exists(settings.GetSettingsFilename()))
    End Sub

    <Fact>
    Public Sub SavedSettingsLoadBackIntoANewInstance()
        Dim saved As New Monitor.Settings
        ' The load result is ignored here; the call only ties this instance to the profile before
        ' it is saved.
        saved.LoadProfile(_ProfileName, True)
        With saved
            .PlayoutConnectionSettings.ApplicationType = ApplicationTypeEnum.PlayoutDaemon
            .PlayoutConnectionSettings.NetworkName = "studio-1"
            .PlayoutConnectionSettings.XApiKey = "playout-key"
            .ResConnectionSettings.NetworkName = "res-host"
            .ResConnectionSettings.XApiKey = "res-key"
            .SecondaryResConnectionSettings.IsEnabled = False
            .ManagementServiceConnectionSettings.NetworkName = "service-host"
            .IsAudioMonitorEnabled = False
            .AudioMonitorSettings.DefaultCaption = "Studio"
            .AudioMonitorSettings.Source.SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTCPStream
        End With
        ' Each changed value is read back through a second, separate instance below, so only what
        ' was written to the file can pass.
        Assert.True(saved.SaveProfile())

        Dim loaded As New Monitor.Settings
        Assert.True(loaded.LoadProfile(_ProfileName, True))

        With loaded
            Assert.Equal(ApplicationTypeEnum.PlayoutDaemon, .PlayoutConnectionSettings.ApplicationType)
            Assert.Equal("studio-1", .PlayoutConnectionSettings.NetworkName)
            Assert.Equal("playout-key", .PlayoutConnectionSettings.XApiKey)
            ' With type PlayoutDaemon, the URL joins the saved network name, port 9180 and that
            ' type's path, so the stored type decides which path is used.
            Assert.Equal("http://studio-1:9180/BrMyriadPlayoutEngine/v6/api/", .PlayoutConnectionSettings.GetApplicationBaseApiUrl())
            Assert.Equal(("res-host", "res-key", ApplicationTypeEnum.RES), (.ResConnectionSettings.NetworkName, .ResConnectionSettings.XApiKey, .ResConnectionSettings.ApplicationType))
            Assert.False(.SecondaryResConnectionSettings.IsEnabled)
            ' The primary RES entry keeps its default of enabled, while the secondary was saved as
            ' disabled.
            Assert.True(.ResConnectionSettings.IsEnabled)
            Assert.Equal("service-host", .ManagementServiceConnectionSettings.NetworkName)
            Assert.False(.IsAudioMonitorEnabled)
            Assert.Equal("Studio", .AudioMonitorSettings.DefaultCaption)
            Assert.Equal(AudioMonitorSource.SourceTypeEnum.RemoteTCPStream, .AudioMonitorSettings.Source.SourceType)
        End With
    End Sub

    <Fact>
    Public Sub SavingKeepsElementsItDoesNotWrite()
        Dim settings As New Monitor.Settings
        settings.LoadProfile(_ProfileName, True)
        Directory.CreateDirectory(ProfileFolder)
        ' Before saving, this writes a file holding an element the settings class does not write
        ' itself.
        Call New XElement("monitorSettings", New XElement("windowPlacement", "left")).Save(settings.GetSettingsFilename())

        Assert.True(settings.SaveProfile())

        Dim root = XElement.Load(settings.GetSettingsFilename())
        Assert.Equal("left", root.Element("windowPlacement")?.Value)
        ' The foreign element stays first, and the sections the class writes follow it in this
        ' order.
        Assert.Equal({"windowPlacement", "playout", "remoteEditServer", "secondaryRemoteEditServer", "managementService", "audioMonitorSettings"},
                     root.Elements().Select(Function(e) e.Name.LocalName).ToArray())
    End Sub

    <Fact>
    Public Sub AnEntryWithoutAnApplicationTypeKeepsItsOwnType()
        Directory.CreateDirectory(ProfileFolder)
        ' Both entries carry only a networkName with no applicationType.
        Call New XElement("monitorSettings",
                          New XElement("remoteEditServer", New XElement("networkName", "res-host")),
                          New XElement("managementService", New XElement("networkName", "service-host"))).Save(Path.Combine(ProfileFolder, "MonitorSettings.xml"))

        Dim settings As New Monitor.Settings
        Assert.True(settings.LoadProfile(_ProfileName, True))

        ' Each entry keeps the type of its own slot: RES uses https on 6947, and the management
        ' service uses http on 9180.
        Assert.Equal("https://res-host:6947/BrMyriadRES/v6/api/", settings.ResConnectionSettings.GetApplicationBaseApiUrl())
        Assert.Equal("http://service-host:9180/BrMyriadPlayoutManagement/v6/api/", settings.ManagementServiceConnectionSettings.GetApplicationBaseApiUrl())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder is deleted recursively and only if it exists, since some tests never save.
        If Directory.Exists(ProfileFolder) Then Directory.Delete(ProfileFolder, True)
    End Sub

End Class
