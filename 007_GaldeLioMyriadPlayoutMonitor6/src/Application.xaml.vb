' Starts the monitor application and then reports periodic usage statistics. Startup initialises
' metrics and the theme, and migrates stored user settings. It then picks a profile from the
' command line, a picker dialog or a fixed default, and loads that profile's settings. If none
' exist, it builds first-run defaults seeded from the playout and RES XML settings files. It then
' shows the main window. A one-shot 30-second timer re-arms itself on every tick and sends an
' "App.Statistics" event on the first tick and then whenever more than an hour has passed since
' the last send.
Imports System.ComponentModel
Imports System.Timers
Imports System.IO
Imports System.Windows
Imports System.Xml.Linq
Imports GaldeLio.AudioMonitorCore6
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Clients
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutMonitor6.Connections

Public Class Application

    ' Interesting bug where using app resources dictionaries don't pass Application.Current.Resources.MergedDictionaries
    ' Therefore we need to call SetTheme later on in the code.

    Private Const APPINSIGHTS_CONN_STRING =
        "InstrumentationKey=00000000-0000-0000-0000-000000000000;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/;ApplicationId=00000000-0000-0000-0000-000000000000"

    Private Const RAYGUN_API_KEY As String = "YOUR_RAYGUN_API_KEY"

    ''' <summary>
    ''' Initialised at the start of Application_Startup, before any statistics are tracked or the
    ''' timer is started.
    ''' </summary>
    Public ReadOnly AppMetrics As New Metrics
    ''' <summary>
    ''' Stays Nothing until the first statistics send, so a Nothing value doubles as the first-run
    ''' flag in the timer handler; afterwards its elapsed time is the gap since the last send.
    ''' </summary>
    Private _TimeSinceLastStatisticsStopwatch As Stopwatch
    ''' <summary>
    ''' Built in Application_Startup with AutoReset off, so each Elapsed fires once and the handler
    ''' must start it again.
    ''' </summary>
    Private WithEvents _AppTimer As Timers.Timer
    Private ReadOnly STATS_INTERVAL As TimeSpan = TimeSpan.FromHours(1)

    ''' <summary>
    ''' Set for the duration of a send, so a call arriving while one is running is skipped rather
    ''' than run twice.
    ''' </summary>
    Private _SendStatsInProgress As Boolean = False

    Friend MonitorSettings As Monitor.Settings
    Friend ProfileName As String

    ''' <summary>
    ''' Polls every 30 seconds but only sends when due. For example, the first tick at 30 s finds no
    ''' stopwatch and sends "firstRun"; later ticks compare the elapsed time with one hour, so the
    ''' next send, "periodic", comes on the first tick after the hour has passed.
    ''' </summary>
    Private Sub _AppTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _AppTimer.Elapsed
        Dim firstRun = (_TimeSinceLastStatisticsStopwatch Is Nothing)
        If firstRun OrElse (_TimeSinceLastStatisticsStopwatch.Elapsed > STATS_INTERVAL) Then
            Dim sharedProps As New Dictionary(Of String, String)
            If firstRun Then
                sharedProps.Add("reason", "firstRun")
            Else
                sharedProps.Add("reason", "periodic")
            End If
            SendApplicationMetricsStatistics(sharedProps)
        End If
        ' Needed because AutoReset is off; without this the timer would fire only once and no
        ' periodic statistics would follow.
        _AppTimer.Start()
    End Sub

    ''' <summary>
    ''' Builds one property bag describing each enabled connection's state and whether its host is
    ''' local, plus the audio monitor type, and sends it as a single event. The stopwatch is paused
    ''' during the send and restarted afterwards even when MonitorSettings is Nothing, so the next
    ''' attempt always waits another full interval.
    ''' </summary>
    Private Sub SendApplicationMetricsStatistics(sharedProps As Dictionary(Of String, String))
        If Not _SendStatsInProgress Then
            _SendStatsInProgress = True

            If (_TimeSinceLastStatisticsStopwatch IsNot Nothing) Then
                _TimeSinceLastStatisticsStopwatch.Stop()
            End If

            If (MonitorSettings IsNot Nothing) Then

                ' Copies sharedProps so the caller's dictionary is not modified by the additions
                ' below.
                Dim propertyBag = New Dictionary(Of String, String)(sharedProps)
                Dim sharedMetrics = New Dictionary(Of String, Double)

                ' When the settings object is missing, the null-conditional yields Nothing, which
                ' If treats as false, so the connection is simply left out of the report.
                If (MonitorSettings.PlayoutConnectionSettings?.IsEnabled) Then
                    propertyBag("PlayoutConnectionState") = PlayoutApplicationConnection.ConnectionStatus.ToString
                    Select Case MonitorSettings.PlayoutConnectionSettings.NetworkName.ToLower
                        Case "127.0.0.1", "localhost", My.Computer.Name.ToLower
                            propertyBag("PlayoutConnection") = "LocalHost"
                        Case Else
                            propertyBag("PlayoutConnection") = "network"
                    End Select
                End If

                If (MonitorSettings.ResConnectionSettings?.IsEnabled) Then
                    propertyBag("ResConnectionState") = ResApplicationConnection.ConnectionStatus.ToString
                    Select Case MonitorSettings.ResConnectionSettings.NetworkName.ToLower
                        Case "127.0.0.1", "localhost", My.Computer.Name.ToLower
                            propertyBag("ResConnection") = "LocalHost"
                        Case Else
                            propertyBag("ResConnection") = "network"
                    End Select
                End If

                ' The secondary RES connection uses its own keys, so both RES connections can
                ' appear in the same event.
                If (MonitorSettings.SecondaryResConnectionSettings?.IsEnabled) Then
                    propertyBag("SecondaryResConnectionState") = SecondaryResApplicationConnection.ConnectionStatus.ToString
                    Select Case MonitorSettings.SecondaryResConnectionSettings.NetworkName.ToLower
                        Case "127.0.0.1", "localhost", My.Computer.Name.ToLower
                            propertyBag("SecondaryResConnection") = "LocalHost"
                        Case Else
                            propertyBag("SecondaryResConnection") = "network"
                    End Select
                End If

                If (MonitorSettings.ManagementServiceConnectionSettings?.IsEnabled) Then
                    propertyBag("ManagementServiceConnectionState") = ManagementServiceApplication.ConnectionStatus.ToString
                    Select Case MonitorSettings.ManagementServiceConnectionSettings.NetworkName.ToLower
                        Case "127.0.0.1", "localhost", My.Computer.Name.ToLower
                            propertyBag("ManagementServiceConnection") = "LocalHost"
                        Case Else
                            propertyBag("ManagementServiceConnection") = "network"
                    End Select
                End If

                ' Only the type name of the audio monitor is reported, and only when the feature
                ' is enabled and a monitor object exists.
                If (MonitorSettings.IsAudioMonitorEnabled) Then
                    If (AudioMonitor IsNot Nothing) Then
                        propertyBag("AudioMonitor") = AudioMonitor.GetType.Name
                    End If
                End If
                AppMetrics.TrackEvent("App.Statistics", propertyBag, sharedMetrics)
            End If

            ' Creating the stopwatch on the first send also ends the first-run state seen by the
            ' timer handler.
            If (_TimeSinceLastStatisticsStopwatch Is Nothing) Then
                _TimeSinceLastStatisticsStopwatch = Stopwatch.StartNew
            Else
                _TimeSinceLastStatisticsStopwatch.Restart()
            End If

            _SendStatsInProgress = False
        End If
    End Sub


    ''' <summary>
    ''' The order matters. Metrics come first so the rest of startup can be tracked. Settings are
    ''' resolved before the main window is created. The statistics timer starts only after
    ''' MonitorSettings exists.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "YOUR_XCEED_LICENSE_KEY"

        ___BRDebug.Append("Initialising Statistics", DebugMode.Info, DebugIndent.None)

        AppMetrics.InitializeApplication(New InitMetricsParams(APPINSIGHTS_CONN_STRING, RAYGUN_API_KEY, True), "Monitor")

        TelerikMethods.SetTheme(TelerikMethods.ThemeEnum.Dark, My.Application.Resources.MergedDictionaries)

        ' Load settings from file...
        '
        If My.Settings.UpgradeRequired Then
            ' Clearing the flag makes the migration run once; the flag is persisted by the
            ' My.Settings.Save call further down.
            My.Settings.Upgrade()
            My.Settings.UpgradeRequired = False
        End If

        ' A profile named with /Profile on the command line takes precedence; an empty result
        ' falls through to the default or the picker.
        ProfileName = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        If (ProfileName = "") Then
            If Profiles.IsMultiProfilesEnabled = False Then
                ProfileName = "Profile1"
            Else
                Dim param As New SelectProfileParams With {
                    .SelectedProfileName = My.Settings.LastProfile
                }
                ' The picker preselects the last used profile; an empty result means nothing was
                ' chosen, so the application exits with code 1.
                ProfileName = SelectProfileWindow.Show(ProfileDescription.LocationTypeFlags.Local, Nothing, param)
                If (ProfileName = "") Then
                    ___BRDebug.ExitMethod("No profile selected")
                    Shutdown(1)
                    Exit Sub
                Else
                    ' The name taken is the one held in param; the return value only serves to
                    ' detect that nothing was chosen.
                    ProfileName = param.SelectedProfileName
                End If
            End If
        End If

        ' Remembered so the picker preselects it next time; persisted by the save below.
        My.Settings.LastProfile = ProfileName
        MonitorSettings = New Monitor.Settings()

        ' A failed load is treated as a first run. All four connections default to Localhost, the
        ' secondary RES is disabled, and API keys are seeded from any existing XML files. The
        ' result is saved so later starts load it directly.
        If (MonitorSettings.LoadProfile(ProfileName, False) = False) Then
            ' First time this user has run the app so update from the xml files

            MonitorSettings.PlayoutConnectionSettings = New ApplicationConnectionSettings(ApplicationTypeEnum.PlayoutDaemon, "Localhost")
            ' Any failure reading the XML is swallowed, leaving the playout connection at its
            ' defaults without a key.
            Try
                Dim settingsFilename = Path.Combine(
                    MediaEngCoreShared.GetMyriadLocalFilesDirectory(ProfileName, MediaEngCoreShared.MyriadVersionEnum.v600),
                    "PlayoutDaemonSettings.xml")

                ' XML settings to be converted:
                ' Load: <connections><requireOpenApiReadKey>, otherwise ignore<openApiReadKey> 
                ' Save: PlayoutConnectionSettings.XApiKey = "Open Source API Key<openApiReadKey>
                If CheckFileExists(settingsFilename) Then
                    ' Opened read-only with full sharing so the file can be read while another
                    ' process has it open for writing or deleting.
                    Using stream As FileStream = File.Open(settingsFilename, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
                        Dim doc = XDocument.Load(stream)
                        If doc IsNot Nothing Then
                            ' The playout key is only copied when the file says a read key is
                            ' required.
                            If XmlFn.ReadSettingFromXml(doc, "connections/requireOpenApiReadKey", False) Then
                                Dim apiKey = XmlFn.ReadSettingFromXml(doc, "connections/openApiReadKey", "")
                                ' String comparison is true only for a non-empty key, so an empty
                                ' or missing value leaves XApiKey unchanged.
                                If apiKey > "" Then
                                    MonitorSettings.PlayoutConnectionSettings.XApiKey = apiKey
                                End If
                            End If
                        End If
                    End Using
                End If
            Catch ex As Exception

            End Try

            MonitorSettings.ResConnectionSettings = New ApplicationConnectionSettings(ApplicationTypeEnum.RES, "Localhost")
            Try
                Dim settingsFilename = Path.Combine(
                    MediaEngCoreShared.GetMyriadLocalFilesDirectory(ProfileName, MediaEngCoreShared.MyriadVersionEnum.v600),
                    "RemoteEditServerSettings.xml")

                ' XML settings to be converted:
                ' Load: <openApi><readKey>, <overrideNetwork>, <lastNetworkName>
                ' Save: ResApplicationConnection.XApiKey = "Open Source API Key<readKey>
                '       ResApplicationConnection.NetworkName = <overrideNetwork> ? "Localhost" : <lastNetworkName>
                If CheckFileExists(settingsFilename) Then
                    Using stream As FileStream = File.Open(settingsFilename, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
                        Dim doc = XDocument.Load(stream)
                        If doc IsNot Nothing Then
                            ' Unlike the playout file, the RES read key is taken whenever one is
                            ' present.
                            Dim apiKey = XmlFn.ReadSettingFromXml(doc, "openApi/readKey", "")
                            If apiKey > "" Then
                                MonitorSettings.ResConnectionSettings.XApiKey = apiKey
                            End If
                        End If
                    End Using
                End If
            Catch ex As Exception

            End Try

            MonitorSettings.SecondaryResConnectionSettings = New ApplicationConnectionSettings(ApplicationTypeEnum.RES, "Localhost") With {.IsEnabled = False}

            MonitorSettings.ManagementServiceConnectionSettings = New ApplicationConnectionSettings(ApplicationTypeEnum.ManagementService, "Localhost")
            MonitorSettings.SaveProfile()
        End If

        ' A failure to persist user settings is ignored so startup still reaches the main window.
        Try
            My.Settings.Save()
        Catch ex As Exception

        End Try

        Dim monitorWindow As New MainWindow()
        ' Registered as the application's main window before showing it.
        MainWindow = monitorWindow
        MainWindow.Show()

        ' 30000 ms gives a first statistics send 30 seconds after startup.
        _AppTimer = New Timers.Timer(30000) With {
            .AutoReset = False
        }
        _AppTimer.Start()

        AppMetrics.ApplicationStartupFinished()
    End Sub

    ''' <summary>
    ''' These connection and monitor properties are assigned outside this class and read by the
    ''' statistics report.
    ''' </summary>
    Public Property PlayoutApplicationConnection As PlayoutApplicationConnection

    Public Property ResApplicationConnection As ResApplicationConnection

    Public Property SecondaryResApplicationConnection As ResApplicationConnection

    Public Property ManagementServiceApplication As PlayoutServiceApplicationConnection

    Public Property AudioMonitor As AudioMonitorBase

End Class
