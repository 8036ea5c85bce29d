' Starts the playout engine as a console daemon: it parses command-line switches, optionally loads
' its playout and debug settings from Azure, sets up debug logging for each library, and checks
' for a second instance and for free disk space. It then starts the application, opens the startup
' stations, starts the web service host, and either connects Azure messaging or starts background
' licence authentication. Any failing step calls ShutdownApplicationAsync with a matching exit
' code and returns, so later steps run only after the earlier ones have succeeded. IsStarting is
' cleared only at the end of the fully successful path.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadCore6.Database
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.EventSubs
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6d.MyriadEventNotifications
Imports GaldeLio.MyriadPlayoutCore6
Imports System.Threading
Imports Newtonsoft.Json

Partial Public Class Application
    Inherits System.Windows.Application
    Implements INotifyPropertyChanged, IAppCallback

    ''' <summary>
    ''' Async Sub startup handler; each Await resumes on the captured context because of
    ''' ConfigureAwait(True), and each early Return follows a shutdown request.
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        CmdLineSilent = True
        ' Storing the delegate in a field keeps it referenced for as long as the console control
        ' handler stays registered.
        _ConsoleHandler = AddressOf ConsoleCtrlCheck

        GeneralEx.SetConsoleCtrlHandler(_ConsoleHandler, True)

        ' Read all the Debug settings so we can pass them over
        Dim Config As DebugConfig = New DebugConfig("", Environment.GetCommandLineArgs().ToList(), Nothing, Nothing)
        ' Debug settings come from the command-line arguments first; the Azure branch below may
        ' override some of them before InitDebug consumes Config.
        Config.SuppressAllMessages = True

        Console.Title = String.Format("{0} v{1}", Info.ProductName, Info.Version)
        Console.WriteLine(MyriadDatabaseCore6.My.Resources.ServiceDaemonResources.StartingPlayoutDaemonV0Text, Info.Version)
        Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.CommandLineColon0Text, Environment.CommandLine)

        LaunchValidationKey = GetArgStringSection(Environment.GetCommandLineArgs(), "/LaunchValidationKey")

        ' The values given with the /AzureStation and /Profile switches are read from the raw
        ' command line; a blank profile falls back to "Profile1".
        Dim AzureStationId As String = GetStringSection2(Environment.CommandLine, "/AzureStation", "=", False, " ", True)
        Dim AzureProfile As String = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        If String.IsNullOrWhiteSpace(AzureProfile) Then AzureProfile = "Profile1"

        ' The whole Azure branch runs only when SetStationKey accepts the station id; otherwise
        ' startup continues with no Azure settings.
        If AzureStorage.SetStationKey(AzureStationId) Then
            CmdLineSilent = True
            _IsAzureStation = True

            Console.WriteLine()
            Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.LookingForAzureSettingsForStation0EllipsisText, AzureStationId)
            Console.WriteLine()


            Dim connectResult As BooleanResult = Await AzureStorage.ConnectToAzureAsync(True, AzureProfile, AzureInfo.GetVaultTenantId(), AzureInfo.GetVaultAppId(), AzureInfo.GetVaultPassword(), CmdLineSilent).ConfigureAwait(True)

            ' A Nothing result makes the condition Nothing, which If treats as False, so a missing
            ' result takes the failure path.
            If connectResult?.Result Then
                SetApplicationDefaultCulture(AzureStorage.CurrentSettings.CultureCode)
            Else
                Console.ForegroundColor = ConsoleColor.Red
                ' Appending "" turns a Nothing message into an empty string, so a blank line is
                ' written instead of nothing.
                Console.WriteLine(connectResult?.FailOrExceptionMessage() & "")
                Await ShutdownApplicationAsync(ExitCodesEnum.AzureUnsuccessfullyConnected, False).ConfigureAwait(True)
                Return
            End If

            Dim settingsFailed As Boolean = False

            Try
                Dim azSettings As StringResult = Nothing

                Try
                    ' The station-specific secret is tried first, and its exceptions are ignored
                    ' so that the shared secret below can still be used.
                    azSettings = Await AzureStorage.ReadStationSecretAsync("PlayoutSettings").ConfigureAwait(True)
                Catch ex As Exception
                End Try

                ' The shared "PlayoutSettings" secret is read when the station secret is missing,
                ' blank or failed; an exception here is not caught inline and reaches the outer
                ' Catch.
                If String.IsNullOrWhiteSpace(azSettings?.Result) Then
                    azSettings = Await AzureStorage.ReadSecretAsync("PlayoutSettings").ConfigureAwait(True)
                End If

                ' Any exception while reading or parsing the JSON sets settingsFailed, which stops
                ' startup.
                AzurePlayoutSettings = JsonConvert.DeserializeObject(Of AzurePlayoutSettings)(azSettings?.Result)

                If AzurePlayoutSettings IsNot Nothing Then
                    Config.ForceDebugMode = AzurePlayoutSettings.DebugMode

                    Config.AsynchronousWriteMode = AzurePlayoutSettings.DebugAsynchronousWriteMode

                    ' The debug path is overridden only when the Azure value is a non-empty
                    ' string; LogToConsole can only switch console logging on, never off.
                    If AzurePlayoutSettings.DebugPath > "" Then
                        Config.DebugFilesPath = AzurePlayoutSettings.DebugPath
                    End If

                    If AzurePlayoutSettings.LogToConsole Then
                        Config.LogToConsole = True
                    End If
                End If
            Catch ex As Exception
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.FailedAzurePlayoutsettingsDoesNotContainValidDataColonText, ex.Message))

                ' We will shut down the application -
                ' we need playout settings to know what devices to initiate, if Azure has bad data then we need this resolved before we start
                settingsFailed = True
            End Try

            If settingsFailed Then
                ' Startup ends here when the Azure settings could not be read or parsed.
                Await ShutdownApplicationAsync(ExitCodesEnum.MyriadResourceDirectoryNotSet, False).ConfigureAwait(True)
                Return
            End If
        End If

        AddHandler Console.CancelKeyPress, AddressOf CancelKeyPressHandler

        ' Setup debug library with available settings, further depending on what options are selected in the individual settings during load will 
        ' enhance the debug info, but if the application crashes during start up this will atleast allow us to do some debugging to see what failed
        InitDebug(Config, True)
        ' EnterMethod needs InitDebug to have run first; it is paired with the ExitMethod calls on
        ' the station paths below.
        EnterMethod()

        ' Check if another instance of the application is already running
        If IsApplicationAlreadyRunning(CmdLineSilent) Then
            Await ShutdownApplicationAsync(ExitCodesEnum.ApplicationAlreadyRunning, False).ConfigureAwait(True)
            Return
        End If

        SuppressApplicationMessageBoxes = True

        ' Setup debug for all libaries individually.
        Dim str As String = "Setting library debug modes"
        ' Each library gets the same SharedConfig, so they all log with the same settings.
        Append(str, DebugMode.Verbose, DebugIndent.None)

        ' Set the library to the new Settings class
        CommonShared.SetDebugMode(SharedConfig)
        GaldeLio.Common6.UI.CommonUIShared.SetDebugMode(SharedConfig)
        DirectoryShared.SetDebugMode(SharedConfig)
        MediaEngCoreShared.SetDebugMode(SharedConfig)
        DbCoreShared.SetDebugMode(SharedConfig)
        PlayoutCoreShared.SetDebugMode(SharedConfig)

        ' Check for adequate free disk space
        If Not GeneralEx.CheckAvailableSystemDiskSpace(536870912L, CmdLineSilent) Then
            Await ShutdownApplicationAsync(ExitCodesEnum.InsufficientFreeDiskSpace, False).ConfigureAwait(True)
            Return
        End If

        ' Metrics start only after the instance and disk checks pass, so a refused start records
        ' no metrics session.
        AppMetrics.InitializeApplication(New InitMetricsParams(PLAYOUTD_APPLICATION_INSIGHTS_CONNSTRING, PLAYOUTD_RAYGUN_APIKEY, True), "PlayoutDaemon")
        InitializeLiveMetrics(New InitLiveMetricsParams(PLAYOUTD_APPLICATION_INSIGHTS_CONNSTRING, "<live-metrics-instrumentation-key>"))

        ' If the /DisableAutoRestart command line was sent we will disable auto restart quicklaunch options
        ' so the application doesn't get restarted
        If Environment.CommandLine.IndexOf("/DisableAutoRestart", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.Playout, False)
            PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.Playout, False)
        End If

        ' Setup the event subscriber
        EventSubscriber = New EventSubscriber()
        ' The subscriber is attached to EventNotifier before StartApplicationAsync runs.
        EventSubscriber.Subscribe(EventNotifier)

        ' If Upgrade or Save throws, UpgradeRequired stays True, so the upgrade is tried again on
        ' the next launch.
        If My.Settings.UpgradeRequired Then
            Try
                ' This line copies the current settings from the previous version assembly
                My.Settings.Upgrade()

                ' Reset UpgradeRequired
                My.Settings.UpgradeRequired = False

                ' Save the upgraded settings
                My.Settings.Save()
            Catch ex As Exception
                ' Ignore
            End Try
        End If
        Console.WriteLine(Localisation.My.Resources.GeneralResources.StartingUpText)
        Dim result As ExitCodesEnum = Await StartApplicationAsync().ConfigureAwait(True)
        If result <> ExitCodesEnum.Normal Then
            ' The exit code from StartApplicationAsync is passed on unchanged.
            Await ShutdownApplicationAsync(result, False).ConfigureAwait(True)
            Return
        End If

        ' With AutoReset off, the timer fires only once, 30 seconds after it starts.
        _AppTimer = New System.Timers.Timer(30000) With {.AutoReset = False}
        _AppTimer.Start()

        Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.OpeningStartupStationText)
        ' MainCTS.Token lets station opening be cancelled along with the rest of the application.
        If Not Await OpenStartupStationsAsync(MainCTS.Token).ConfigureAwait(True) Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.FailedToOpenStartupStationText)
            Await ShutdownApplicationAsync(ExitCodesEnum.FailedToOpenStartupStation, False).ConfigureAwait(True)
            Return
        Else
            ' Prints the keys of the open stations, e.g. stations 1 and 4 give "1,4".
            Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.OpenStationsColonText, String.Join(",", ActiveStations.Select(Function(x) x.Key.ToString()).ToList))

            Dim sh As Connections.WebServiceHost = SharedWebServiceHost
            Console.WriteLine(Localisation.My.Resources.InternetResources.StartingWebServiceHostText)
            ' A listener that fails to start is only reported in red; startup continues without
            ' it.
            If Not Await sh.StartupListenerAsync(PlayoutSettings?.Connections?.EngineReference, CmdLineSilent).ConfigureAwait(True) Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(Localisation.My.Resources.InternetResources.FailedCouldNotStartWebServiceHostText)
                Console.ResetColor()
            End If

            If AzureStorage.IsConnected Then
                With AzureStorage.CurrentSettings
                    ' Messaging is set up only when Azure is connected and the endpoint string is
                    ' non-empty; a Nothing endpoint fails the > "" test.
                    If .ServiceBusEndPoint > "" Then
                        Console.WriteLine(Localisation.My.Resources.GeneralResources.ConnectingToEventNotificationProviderText)

                        Const SUBSCRIPTION_NAME As String = "Playout{0}"

                        ' The subscription name is built per location, e.g. location 7 gives
                        ' "Playout7".
                        Dim subscriptionName As String = String.Format(SUBSCRIPTION_NAME, SharedSettings.LocationId.ToInvariantString())
                        AzureMessagingProvider = New AzureMessagingProvider(.ServiceBusEndPoint, subscriptionName)

                        'local variables needed for the topics and queues for this client
                        Dim topics As New List(Of TopicStructure)
                        ' Both lists get the same entries: System, Global, and one Station topic
                        ' per open station. With stations 1 and 4, each list holds four topics,
                        ' the last two referencing "1" and "4".
                        Dim topicsToReceive As New List(Of TopicStructure)
                        Dim queues As New List(Of QueueStructure)

                        'add topic subscriptions separately for those they want to send
                        Dim StationTopic As TopicStructure = New TopicStructure() With {.Topic = TopicStructure.TopicEnum.System}
                        topics.Add(StationTopic)
                        topicsToReceive.Add(StationTopic)

                        Dim GlobalTopic As TopicStructure = New TopicStructure() With {.Topic = TopicStructure.TopicEnum.Global}
                        topics.Add(GlobalTopic)
                        topicsToReceive.Add(GlobalTopic)

                        For Each Item As KeyValuePair(Of Integer, ActiveStationInfo) In ActiveStations
                            Dim activeStationTopic As TopicStructure = New TopicStructure() With {.Topic = TopicStructure.TopicEnum.Station}
                            activeStationTopic.TopicReference = CStr(Item.Key)
                            topics.Add(activeStationTopic)
                            topicsToReceive.Add(activeStationTopic)
                        Next
                        ' Each open station gets its own Internal queue keyed by its station
                        ' number, kept apart from the two shared queues added below.
                        Dim stationQueues As New List(Of QueueStructure)
                        Dim stationQueue As QueueStructure
                        For Each Item As KeyValuePair(Of Integer, ActiveStationInfo) In ActiveStations
                            stationQueue = New QueueStructure() With {.Queue = QueueStructure.QueueEnum.Internal}
                            stationQueue.QueueReference = CStr(Item.Key)
                            stationQueues.Add(stationQueue)
                        Next

                        queues.Add(New QueueStructure(QueueStructure.QueueEnum.LogAppend))
                        queues.Add(New QueueStructure(QueueStructure.QueueEnum.TrackreportUrl))

                        ' Topics and queues are added only after the service client has been
                        ' created successfully; otherwise this step is skipped without a message.
                        Dim servResult As BooleanResult = AzureMessagingProvider.CreateServiceClient()
                        If servResult IsNot Nothing AndAlso servResult.Result Then
                            Dim addTopicResult As BooleanResult = Await AzureMessagingProvider.AddTopicAsync(topics, topicsToReceive).ConfigureAwait(True)
                            If addTopicResult IsNot Nothing Then
                                If addTopicResult.Result Then
                                Else
                                End If
                            End If

                            Dim addQueueResult As BooleanResult = Await AzureMessagingProvider.AddQueueAsync(stationQueues, queues).ConfigureAwait(True)
                            If addQueueResult IsNot Nothing Then
                                If addQueueResult.Result Then
                                Else
                                End If
                            End If
                        End If
                    End If
                End With
            Else
                ' Background licence authentication runs only when Azure storage is not connected.
                _LicenseManager.StartBackgroundAuthentication()
            End If

            AppMetrics.ApplicationStartupFinished()

            'Track we are open in the database
            If DirectoryDatabase IsNot Nothing Then
                ' The second argument is True when Azure storage is not connected.
                Await DirectoryDatabase.LogApplicationLoadedAsync(My.Application.Info, Not AzureStorage.IsConnected).ConfigureAwait(True)
            End If

            ' Cleared only here, after every startup step on the success path has finished.
            IsStarting = False

            Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.EngineHostRunningText)

            ExitMethod()
        End If
    End Sub
End Class
