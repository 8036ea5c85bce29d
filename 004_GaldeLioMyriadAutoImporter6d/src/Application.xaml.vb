' Hosts the importer as a console-driven WPF application that runs like a service. Startup
' registers console and Ctrl+C handlers, reads the command line and, for an Azure station, loads
' its settings and debug overrides. It then sets up debug logging, checks for a running instance
' and free disk space, and starts metrics before StartApplicationAsync loads the profile settings.
' That method opens the directory and main databases, picks the database, checks station enablers,
' registers this machine's location and creates the import engine. Every exit path funnels into
' ShutdownApplicationAsync, which _IsShutdown guards. A one-shot 30-second timer sends hourly
' statistics and runs the daily debug cleanup.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Databases
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadAutoImporter6d.AutoImporter
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json

Partial Public Class Application : Inherits System.Windows.Application
    ''' <summary>
    ''' These constants are passed together to AppMetrics.InitializeApplication during startup, for
    ''' Application Insights telemetry and Raygun error reporting.
    ''' </summary>
    Private Const MYRIADAUTOIMPORTER6_APPINSIGHTS_CONNSTRING As String = "InstrumentationKey=<your-instrumentation-key>;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/"
    Private Const MYRIADAUTOIMPORTERD_RAYGUN_APIKEY As String = "<your-raygun-api-key>"
    ''' <summary>
    ''' The name and product id go into the ProductInfo that StartApplicationAsync uses to build the
    ''' DirectoryDatabase.
    ''' </summary>
    Private Const MYRIADAUTOIMPORTER_DIRECTORY_APPNAME As String = "Myriad AutoImporter v6"
    Private Const MYRIADAUTOIMPORTER_PRODUCT_ID As Integer = 10111


#Region "Startup Application"

    ''' <summary>
    ''' The delegate is kept in a field so the garbage collector cannot reclaim it while native
    ''' console code still holds a pointer to it. ConsoleHandler also calls GC.KeepAlive on it.
    ''' </summary>
    Private _ConsoleHandler As GeneralEx.PHANDLER_ROUTINE

    ''' <summary>
    ''' This is filled from the /LaunchValidationKey command-line argument during startup.
    ''' </summary>
    Friend Property LaunchValidationKey As String
    ''' <summary>
    ''' Set to True at startup. It is passed as the silent flag to the settings, disk-space,
    ''' directory and database calls.
    ''' </summary>
    Public CmdLineSilent As Boolean = False
    Public SuppressApplicationMessageBoxes As Boolean = False
    Public AppMetrics As New Metrics(Me, False)

    ''' <summary>
    ''' Each value is passed to Shutdown, so the process exit code shows which startup step failed.
    ''' Application_Exit compares against AlreadyRunning so that a second instance skips the
    ''' teardown sequence.
    ''' </summary>
    Public Enum ExitCodesEnum
        Ok = 0
        NoProfileSelected = 1
        PlayoutSettingsLoadFailed = 11
        SharedSettingsLoadFailed = 13
        NoDatabasesFound = 51
        NoDatabaseSelected = 52
        DirectoryOpenFailed = 58
        DatabaseOpenFailed = 59
        LocationFailed = 81
        LoginFailed = 91
        NotEnoughDiskSpace = 95
        AlreadyRunning = 99
    End Enum

    Private _SharedSettings As SharedSettings

    Public LoggingBasePath As String

    ''' <summary>
    ''' Set only when AzureStorage.SetStationKey accepts the /AzureStation value. It makes
    ''' StartApplicationAsync take SharedSettings and the initial database from the Azure station
    ''' settings instead of local profile files.
    ''' </summary>
    Friend _IsAzureStation As Boolean
    ''' <summary>
    ''' Deserialised from the "AutoImporterSettings" secret. Its debug fields override the
    ''' DebugConfig before InitDebug runs.
    ''' </summary>
    Friend AzureAutoImporterSettings As AzAutoImporterSettings
    ''' <summary>
    ''' Set once near the start of ShutdownApplicationAsync. ConsoleHandler and Application_Exit
    ''' check it so the teardown runs only once.
    ''' </summary>
    Private _IsShutdown As Boolean

    Public Property SharedSettings As SharedSettings
        Get
            Return _SharedSettings
        End Get
        Set(value As SharedSettings)
            _SharedSettings = value
        End Set
    End Property

    Friend Property DirectoryDatabase As DirectoryDatabase

    ''' <summary>
    ''' With no window to show, each progress step is written to the debug log and to the console
    ''' instead.
    ''' </summary>
    Friend Sub SetMainSplashAction(action As String)
        ___BRDebug.Append($"Action: '{action}'")
        Console.WriteLine(action)
    End Sub

    ''' <summary>
    ''' Handles console control events by running the full shutdown synchronously, blocking on the
    ''' task so teardown completes before the handler returns. Exceptions are swallowed, so it
    ''' always returns True, which marks the event as handled.
    ''' </summary>
    Public Function ConsoleHandler(ctrlType As CtrlTypes) As Boolean
        GC.KeepAlive(_ConsoleHandler)
        ' Skipped when a shutdown has already run or an exit is in progress, so a console close
        ' after Ctrl+C does not repeat the teardown.
        If Not _IsShutdown AndAlso Not ExitInProgress Then
            Try
                Console.WriteLine(Localisation.My.Resources.GeneralResources.RequestingApplicationShutdown0EllipsisText, ctrlType.ToString)
                ShutdownApplicationAsync(ExitCodesEnum.Ok, False).GetAwaiter().GetResult()
                Console.WriteLine(Localisation.My.Resources.GeneralResources.ApplicationShutdownCompleteText)
            Catch ex As Exception
            End Try
        End If
        Return True
    End Function

#Region "Startup"

    ''' <summary>
    ''' Wpf Application Startup
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        CmdLineSilent = True ' Running as windows service so set the command line silent options 
        _ConsoleHandler = New GeneralEx.PHANDLER_ROUTINE(AddressOf ConsoleHandler)
        GeneralEx.SetConsoleCtrlHandler(_ConsoleHandler, True)

        ' Passing Nothing leaves the debug mode to come from the command-line arguments, unless
        ' the Azure settings below force it.
        Dim defaultDebugMode As DebugMode? = Nothing
        Dim config As New DebugConfig(, Environment.GetCommandLineArgs().ToList, defaultDebugMode, Nothing)
        config.SuppressAllMessages = True ' Do not let debug mode trigger message boxes


        ' Setup the console text so we can see the app window
        Console.Title = $"{Info.ProductName} v{Info.Version}"

        Console.WriteLine(MyriadDatabaseCore6.My.Resources.ServiceDaemonResources.StartingAutoimporterDaemonV0Text, Info.Version)

        Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.CommandLineColon0Text, Environment.CommandLine)

        LaunchValidationKey = GetArgStringSection(Environment.GetCommandLineArgs, "/LaunchValidationKey")

        Dim stationKeyString As String = GetStringSection2(Environment.CommandLine, "/AzureStation")
        ' A missing or blank /Profile falls back to "Profile1". StartApplicationAsync reads the
        ' same argument again and applies the same default.
        Dim profileName As String = GetStringSection2(Environment.CommandLine, "/Profile")
        If String.IsNullOrWhiteSpace(profileName) Then
            profileName = "Profile1"
        End If

        If AzureStorage.SetStationKey(stationKeyString) Then
            _IsAzureStation = True

            Console.WriteLine()
            Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.LookingForAzureSettingsForStation0EllipsisText, stationKeyString)
            Console.WriteLine()

            ' Connects to Azure with the vault credentials. Any failure ends the process with
            ' SharedSettingsLoadFailed before the debug logging is set up.
            Dim connectResult As BooleanResult = Await AzureStorage.ConnectToAzureAsync(True, profileName, AzureInfo.GetVaultTenantId, AzureInfo.GetVaultAppId, AzureInfo.GetVaultPassword, CmdLineSilent)

            If connectResult Is Nothing OrElse connectResult.Result = False Then
                Console.ForegroundColor = ConsoleColor.Red
                ' connectResult may be Nothing here, so the null-conditional read can leave the
                ' printed message empty.
                Dim message As String = connectResult?.FailOrExceptionMessage
                Console.WriteLine(message)
                Shutdown(ExitCodesEnum.SharedSettingsLoadFailed)
                Exit Sub
            End If

            ' The culture is applied before any further localised text is written.
            HelperWpf.SetApplicationDefaultCulture(AzureStorage.CurrentSettings.CultureCode)

            Dim settingsResult As StringResult
            Try
                settingsResult = Await AzureStorage.ReadSecretAsync("AutoImporterSettings")

                ' A null secret result deserialises to Nothing, which skips the debug overrides
                ' and the success message but still continues. Any exception, including malformed
                ' JSON, ends the process with PlayoutSettingsLoadFailed.
                AzureAutoImporterSettings = JsonConvert.DeserializeObject(Of AzAutoImporterSettings)(settingsResult?.Result)
                If AzureAutoImporterSettings IsNot Nothing Then
                    If _IsAzureStation Then
                        ' These overrides are applied before InitDebug, so the debug files use the
                        ' configured mode and path from the first logged entry.
                        config.ForceDebugMode = AzureAutoImporterSettings.DebugMode
                        config.AsynchronousWriteMode = AzureAutoImporterSettings.DebugAsynchronousWriteMode
                        ' The VB string comparison > "" is true for any non-empty path.
                        If AzureAutoImporterSettings.DebugPath > "" Then config.DebugFilesPath = AzureAutoImporterSettings.DebugPath
                        If AzureAutoImporterSettings.LogToConsole Then config.LogToConsole = True
                    End If
                    Console.WriteLine(MyriadDatabaseCore6.My.Resources.ImporterGroupResources.SuccessfullyDownloadedAutoimportersettingsText)
                End If
            Catch ex As Exception
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(MyriadDatabaseCore6.My.Resources.ImporterGroupResources.FailedAzureAutoImporterSettingsDoesNotContainValidDataText)
                Shutdown(ExitCodesEnum.PlayoutSettingsLoadFailed)
                Exit Sub
            End Try
        End If

        AddHandler Console.CancelKeyPress, AddressOf CancelKeyPressHandler

        ' My.Settings.Upgrade copies values saved by a previous application version. Clearing the
        ' flag and saving makes this run once; the same block in StartApplicationAsync then finds
        ' the flag already cleared.
        If My.Settings.UpgradeRequired Then
            Try
                My.Settings.Upgrade()
                My.Settings.UpgradeRequired = False
                My.Settings.Save()
            Catch ex As Exception
            End Try
        End If

        ' Connect to our logging directories
        InitDebug(config, True)
        ' InitDebug must come first, because EnterMethod and the library SetDebugMode calls use
        ' ___BRDebug.SharedConfig.
        EnterMethod()
        ___BRDebug.Append("Setting library debug modes")

        CommonUIShared.SetDebugMode(___BRDebug.SharedConfig)
        Directory6.DirectoryShared.SetDebugMode(___BRDebug.SharedConfig)
        MediaEngCoreShared.SetDebugMode(___BRDebug.SharedConfig)
        DbCoreShared.SetDebugMode(___BRDebug.SharedConfig)

        ' A second instance exits with AlreadyRunning, and Application_Exit then skips the
        ' shutdown sequence for that code.
        If IsApplicationAlreadyRunning(CmdLineSilent) Then
            Shutdown(ExitCodesEnum.AlreadyRunning)
            Exit Sub
        End If

        ' The check requires 536870912 bytes (512 × 1024 × 1024, i.e. 512 MiB) of free system disk
        ' space.
        If GeneralEx.CheckAvailableSystemDiskSpace(536870912L, CmdLineSilent) = False Then
            Shutdown(ExitCodesEnum.NotEnoughDiskSpace)
            Exit Sub
        End If

        ' Metrics are initialised before StartApplicationAsync, and the Raygun user is the machine
        ' name, so errors can be grouped per host.
        AppMetrics.InitializeApplication(New Metrics.InitMetricsParams(MYRIADAUTOIMPORTER6_APPINSIGHTS_CONNSTRING, MYRIADAUTOIMPORTERD_RAYGUN_APIKEY, True), "AutoImporterDaemon")
        Metrics.SetRaygunUserId(My.Computer.Name)

        ' Any non-Ok code ends the process with that code. Application_Exit then runs
        ' ShutdownApplicationAsync to close whatever StartApplicationAsync had already opened.
        Dim startApplicationResult = Await StartApplicationAsync()
        If startApplicationResult <> ExitCodesEnum.Ok Then
            Shutdown(startApplicationResult)
            Exit Sub
        End If
        ' StartupAsync relies on the engine that StartApplicationAsync created with Init and
        ' loaded with LoadSettingsAsync.
        Await ImporterEngine.StartupAsync(True)
        Dim engine = Me.ImporterEngine
        Console.WriteLine()
        Console.ForegroundColor = ConsoleColor.Green
        Console.WriteLine(MyriadDatabaseCore6.My.Resources.ImporterGroupResources.FoundEnabledImporterGroupsColonText, engine.Groups.Count)
        Console.ResetColor()
        ' Writes one console line per group, showing its reference, name, source description and
        ' check-time description.
        For Each importerGroup In engine.Groups
            Console.WriteLine(String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.Value01From23Text, importerGroup.Reference, importerGroup.GroupName, importerGroup.Settings.SourceLocationDescription, importerGroup.Settings.CheckTimeDescription))
        Next
        Console.WriteLine()

        SetMainSplashAction(Localisation.My.Resources.GeneralResources.ReadyFullStopText)

        My.Application.AppMetrics.ApplicationStartupFinished()

        ' AutoReset False makes the timer fire once. _AppTimer_Elapsed restarts it at its end, so
        ' ticks never overlap and each one starts 30 s (30000 ms) after the previous handler
        ' finishes.
        _AppTimer = New System.Timers.Timer(30000) With {.AutoReset = False}

        _AppTimer.Start()

        ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns Ok or the exit code of the first failing step. Objects already assigned to
    ''' DirectoryDatabase or MyriadDatabase stay set on failure, so ShutdownApplicationAsync can
    ''' close them.
    ''' </summary>
    Private Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)
        If My.Settings.UpgradeRequired Then
            Try
                My.Settings.Upgrade()
                My.Settings.UpgradeRequired = False
                My.Settings.Save()
            Catch ex As Exception
            End Try
        End If

        SetMainSplashAction(Localisation.My.Resources.GeneralResources.SelectingProfileEllipsisText)
        Dim profileName As String = GetStringSection2(Environment.CommandLine, "/Profile")
        If profileName = "" Then
            profileName = "Profile1"
        End If
        Console.WriteLine($"Profile: {profileName}")
        ' The chosen profile is remembered in user settings. A failed save is ignored.
        My.Settings.LastProfile = profileName
        Try
            My.Settings.Save()
        Catch ex As Exception
        End Try

        ' The profile's local files directory must exist or be creatable. Otherwise startup stops
        ' with NoProfileSelected.
        If Not SharedMethods.CreateDirectory(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad6), CmdLineSilent) Then
            ExitMethod("No profile selected")
            Return ExitCodesEnum.NoProfileSelected
        End If

        Dim importerSettings As New AutoImporter.Settings() With {.ProfileName = profileName}
        ' For an Azure station, SharedSettings comes from the station settings with the profile
        ' name overwritten, and the initial database comes from the station's database location.
        ' The local loading below then runs only if the station has no SharedSettings.
        If _IsAzureStation Then
            With AzureStorage.CurrentSettings
                Console.Title = $"{Info.ProductName} v{Info.Version} - '{AzureStorage.StationName}'"
                If .SharedSettings IsNot Nothing Then .SharedSettings.ProfileName = profileName
                SharedSettings = .SharedSettings
                importerSettings.InitialDatabase = .DatabasesLocationSettings.databaseName
            End With
        End If

        If SharedSettings Is Nothing Then
            SetMainSplashAction(MyriadDatabaseCore6.My.Resources.DatabaseResources.LoadingSharedSettingsEllipsisText)
            SharedSettings = New SharedSettings()
            ' With silent mode on, no load problems are reported interactively. Only FileNotFound
            ' and Failed abort startup; any other result carries on.
            Dim loadResult = SharedSettings.LoadProfile(profileName, False, If(CmdLineSilent, MyriadDatabaseCore6.SharedSettings.LoadProfileReportingLevelFlags.None, MyriadDatabaseCore6.SharedSettings.LoadProfileReportingLevelFlags.All))
            ' When the importer settings cannot be loaded, they are saved with their defaults,
            ' which creates the settings file for the next start.
            If Not importerSettings.LoadProfile(profileName, CmdLineSilent) Then
                importerSettings.SaveProfile()
            End If
            MyriadPlayout6.Tools.ToolsSharedSettings.Current.LoadProfile(profileName, CmdLineSilent)
            If loadResult = MyriadDatabaseCore6.SharedSettings.LoadSettingsResultEnum.FileNotFound OrElse loadResult = MyriadDatabaseCore6.SharedSettings.LoadSettingsResultEnum.Failed Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.FailedToLoadSharedSettings0From1Text, EnumFunctions.EnumDescription(loadResult), SharedSettings.GetSettingsFilename()))
                Console.ResetColor()
                ExitMethod("failed to SharedSettings.LoadProfile")
                Return ExitCodesEnum.SharedSettingsLoadFailed
            End If
            Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.LoadedSharedSettingsFromColon0Text, SharedSettings.GetSettingsFilename())
            Console.WriteLine(MyriadDatabaseCore6.My.Resources.ImporterGroupResources.LoadedAutoimporterSettingsFromColonText, importerSettings.GetSettingsFilename())
        End If

        ' LoggingBasePath must be set here because the engine's Init and SetupLogging use it later
        ' in this method.
        LoggingBasePath = SharedSettings.FileLocations.GetLogPath(MyriadDatabaseCore6.SharedSettings.FileLocationsClass.LogPathTypeEnum.General)
        AutoImporterSettings = importerSettings

        SetMainSplashAction(Localisation.My.Resources.GeneralResources.LoadingSecurityDirectoryEllipsisText)
        Dim productInfo As New ProductInfo("NoLicense", "NOPSQUID", MYRIADAUTOIMPORTER_DIRECTORY_APPNAME, MYRIADAUTOIMPORTER_PRODUCT_ID)
        Dim directoryDb As New DirectoryDatabase(productInfo)
        directoryDb.LoadProfile(profileName, True)
        ' The directory database uses the same SQL connection string as the shared settings' file
        ' locations.
        directoryDb.SqlConnectionSettings = New SqlConnectionSettings(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)

        ' A custom directory database name applies only when it is enabled and non-empty.
        If SharedSettings.FileLocations.UseCustomDirectoryName AndAlso SharedSettings.FileLocations.CustomDirectoryName > "" Then
            directoryDb.DatabaseName = SharedSettings.FileLocations.CustomDirectoryName
        End If

        ' A False result and an exception both give DirectoryOpenFailed. Only the exception is
        ' also reported through ReportError.
        Try
            If Not Await directoryDb.OpenDefaultDatabaseAsync(True, CmdLineSilent) Then
                ExitMethod2(, "failed to open Directory Database")
                Return ExitCodesEnum.DirectoryOpenFailed
            End If
        Catch ex As Exception
            ReportError(MyriadDatabaseCore6.My.Resources.DatabaseResources.OpeningTheDirectoryDatabaseErrorText, ex, CmdLineSilent)
            ExitMethod2(, "failed to open Directory Database")
            Return ExitCodesEnum.DirectoryOpenFailed
        End Try

        DirectoryDatabase = directoryDb
        Await DirectoryDatabase.LogApplicationLoadedAsync(My.Application.Info, Not AzureStorage.IsConnected)

        SetMainSplashAction(MyriadDatabaseCore6.My.Resources.DatabaseResources.CheckingForDatabaseEllipsisText)
        ' The database is chosen in this order. First comes /Database, if it exists on the server.
        ' Next is the saved InitialDatabase, if it exists; otherwise it is cleared. Last, the
        ' single playout database on the server is used. For example, with no /Database argument,
        ' a saved name that no longer exists and two databases on the server, startup ends with
        ' NoDatabaseSelected.
        Dim fileLocations = SharedSettings.FileLocations
        Dim databaseName As String = ""
        Dim commandLineDatabase As String = GetStringSection2(Environment.CommandLine, "/Database")
        If commandLineDatabase > "" Then
            SetMainSplashAction(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.CheckingCommandLineDatabaseExistsEllipsisText, commandLineDatabase))
            If Await Databases.CheckDatabaseExistsAsync(fileLocations.SqlConnectionSettings.ConnectionString, commandLineDatabase, CmdLineSilent) Then
                databaseName = commandLineDatabase
            Else
                commandLineDatabase = ""
            End If
        End If

        If databaseName = "" AndAlso AutoImporterSettings.InitialDatabase > "" Then
            SetMainSplashAction(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.CheckingDatabaseInSettingsExistsEllipsisText, AutoImporterSettings.InitialDatabase))
            If Await Databases.CheckDatabaseExistsAsync(fileLocations.SqlConnectionSettings.ConnectionString, AutoImporterSettings.InitialDatabase, CmdLineSilent) Then
                databaseName = AutoImporterSettings.InitialDatabase
            Else
                AutoImporterSettings.InitialDatabase = ""
            End If
        End If

        If databaseName = "" Then
            Dim databaseList As List(Of DatabaseDescription) = Await Databases.ReadAllDatabaseDescriptionsAsync(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.MyriadPlayout6, CancellationToken.None, 2, True)
            ' Zero databases or several are both refused, because the code will not guess between
            ' candidates.
            If databaseList Is Nothing OrElse databaseList.Count <> 1 Then
                Console.WriteLine("No database specified, could not determine correct database")
                ExitMethod2(, "Could not determine Database")
                Return ExitCodesEnum.NoDatabaseSelected
            End If
            databaseName = databaseList.FirstOrDefault.DBName
        End If

        ' Storing the chosen name lets the next start go straight to it. An Azure station already
        ' has InitialDatabase set from its station settings, so that value is kept.
        If AutoImporterSettings.InitialDatabase = "" Then
            AutoImporterSettings.InitialDatabase = databaseName
            AutoImporterSettings.SaveProfile()
        End If
        My.Settings.LastDatabase = databaseName

        ___BRDebug.Append("Creating Myriad Database object")
        Dim database As New MyriadDatabase(Nothing, SharedSettings.FileLocations, DirectoryDatabase)
        SetMainSplashAction(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.OpeningDatabaseValueEllipsisText, databaseName))
        ' A database that cannot be opened ends startup with DatabaseOpenFailed.
        If Not Await database.OpenDatabaseAsync(databaseName, SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, CmdLineSilent)) Then
            ExitMethod("Failed to Open the Myriad Database")
            Return ExitCodesEnum.DatabaseOpenFailed
        End If
        database.StartHousekeepingTimer(False)
        ' Assigning through the property also picks up the Media object and attaches the
        ' WithEvents handlers for both.
        MyriadDatabase = database

        ' At least one station with the AutoImporter feature enabled is required. A null result or
        ' null list is treated as a database failure.
        Dim stationsResult = Await MyriadDatabase.ReadAnyFeaturesEnabledStationsAsync(StationInfo.StationTypeEnum.All, Stations.EnablerCodeFeaturesFlags.AutoImporter)
        If stationsResult?.Result Is Nothing Then
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.FailedWhileCheckingEnablerCodeColon0Text, stationsResult?.FailOrExceptionMessage())
            Console.ResetColor()
            ExitMethod("Failed to check enabler codes")
            Return ExitCodesEnum.DatabaseOpenFailed
        End If

        Dim autoImporterEnabled As Boolean = False
        If stationsResult.Result.Count >= 1 Then
            autoImporterEnabled = True
        ElseIf stationsResult.Result.Count = 0 AndAlso AzureStorage.IsConnected AndAlso Not String.IsNullOrWhiteSpace(AzureStorage.CurrentSettings.AutoImporterSettings.Length) AndAlso AzureStorage.CurrentSettings.AutoImporterSettings.Length > 2 Then
            autoImporterEnabled = True
        End If

        If Not autoImporterEnabled Then
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine(MyriadDatabaseCore6.My.Resources.ImporterGroupResources.AutoImporterNotEnabledInAnyStationEnablersForThisDatabaseText)
            Console.ResetColor()
            ' The saved database is cleared so the next start does not select this database again
            ' automatically.
            My.Application.AutoImporterSettings.InitialDatabase = ""
            My.Application.AutoImporterSettings.SaveProfile()
            ExitMethod("No AutoImporter enabled station enablers")
            Return ExitCodesEnum.DatabaseOpenFailed
        End If

        SetMainSplashAction(Localisation.My.Resources.GeneralResources.GettingRegisteringLocationIdEllipsisText)
        ' Registers this machine, software type and profile. A returned id of 0 is treated as
        ' failure. Otherwise the id is copied to both SharedSettings and the database.
        Dim locationResult As IntegerResult = Await MyriadDatabase.RegisterLocationAsync(New RegisterLocationParams(Environment.MachineName, LocationInfo.SoftwareTypeEnum.AutoImporter6, GetApplicationInformationalVersion(True), Nothing, profileName))
        If locationResult.Result = 0 Then
            ExitMethod("Failed to Open the Myriad Database")
            Return ExitCodesEnum.LocationFailed
        End If
        SharedSettings.LocationId = locationResult.Result
        MyriadDatabase.LocationId = locationResult.Result

        ' The engine must be initialised before SetupLogging and LoadSettingsAsync.
        ' Application_Startup calls StartupAsync on it after this method returns.
        AutoImportEngine.Current.Init(MyriadDatabase, My.Application.LoggingBasePath, My.Application.CmdLineSilent)
        ImporterEngine = AutoImportEngine.Current
        ImporterEngine.SharedLogging.SetupLogging(My.Application.LoggingBasePath, Nothing, AppLog.FileFlags.LogFile Or AppLog.FileFlags.ErrorFile, CmdLineSilent)
        Await ImporterEngine.LoadSettingsAsync(CmdLineSilent)

        Return ExitCodesEnum.Ok
    End Function

#End Region

    ''' <summary>
    ''' Declared WithEvents so LogActionEvent is handled. The property setter also swaps
    ''' _MyriadMedia, so media events follow the current database, and setting Nothing clears both.
    ''' </summary>
    Private WithEvents _MyriadDatabase As MyriadDatabase

    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return _MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            ' Assigning the same object again is skipped, so the media handler is not re-attached.
            If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                _MyriadDatabase = value
                _MyriadMedia = _MyriadDatabase?.Media
            End If
        End Set
    End Property

    ''' <summary>
    ''' Forwards database log events to the directory database without waiting for them.
    ''' </summary>
    Private Sub _MyriadDatabase_LogActionEvent(sender As MyriadDatabase, logItem As EventItem) Handles _MyriadDatabase.LogActionEvent
        If logItem IsNot Nothing Then AddEventToDirectoryAsync(logItem)
    End Sub

    Private WithEvents _MyriadMedia As MyriadMedia
    ''' <summary>
    ''' Republishes local media actions on the MediaWatch topic. Messages marked as received are
    ''' skipped so ones that arrived from the topic are not echoed back. Nothing is sent when there
    ''' is no engine or it has no Azure messaging provider.
    ''' </summary>
    Private Async Sub _MyriadMedia_ActionEvent(sender As MyriadMedia, e As MyriadMedia.MyriadMediaActionEventArgs) Handles _MyriadMedia.ActionEvent

        If sender Is Nothing OrElse e.IsReceivedMessage OrElse ImporterEngine?.AzureMessagingProvider Is Nothing Then Exit Sub
        Dim topicStructure As New TopicStructure(TopicStructure.TopicEnum.MediaWatch)
        Dim message = New MediaActionMessage() With {.e = e}
        Await ImporterEngine.AzureMessagingProvider.SendTopicMessageAsync(topicStructure, message)
    End Sub

    Public Property AutoImporterSettings As AutoImporter.Settings = New AutoImporter.Settings()

    ''' <summary>
    ''' Callers do not await this. When the directory database is open, it writes the event there.
    ''' </summary>
    Public Async Sub AddEventToDirectoryAsync(eventItem As Directory6.EventItem)
        If DirectoryDatabase Is Nothing Then Exit Sub
        With eventItem
            ' A zero ContactReference is replaced with the reference of the logged-in directory
            ' user, when there is one.
            If .ContactReference = 0 And DirectoryDatabase.CurrentUser IsNot Nothing Then .ContactReference = DirectoryDatabase.CurrentUser.Reference
        End With

        Await DirectoryDatabase.AddEventAsync(eventItem)

    End Sub

#End Region

#Region "ShutdownApplication"
    ''' <summary>
    ''' ConsoleHandler and Application_Exit read this through the property and skip their own
    ''' shutdown call while it is True.
    ''' </summary>
    Private _ExitInProgress As Boolean

    Public Property ExitInProgress As Boolean
        Get
            Return _ExitInProgress
        End Get
        Friend Set(value As Boolean)
            If Not _ExitInProgress.Equals(value) Then
                _ExitInProgress = value
            End If
        End Set
    End Property

    Private _ImporterEngine As AutoImportEngine

    Friend Property ImporterEngine As AutoImportEngine
        Get
            Return _ImporterEngine
        End Get
        Set(value As AutoImportEngine)
            If _ImporterEngine Is Nothing OrElse Not _ImporterEngine.Equals(value) Then
                _ImporterEngine = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tears down in dependency order. The engine stops first, so imports end before the databases
    ''' they use close. Then settings are saved, the main database closes and the directory database
    ''' closes. Last, the final log entry is written, the logs are flushed and Shutdown runs.
    ''' _IsShutdown is set before the first Await, so a later call exits early.
    ''' </summary>
    Friend Async Function ShutdownApplicationAsync(exitCode As ExitCodesEnum, remoteShutdownRequest As Boolean) As Task
        EnterMethod2()
        Try
            ' A remote shutdown request is logged before the guard, so it is recorded even when
            ' the shutdown has already run.
            If remoteShutdownRequest Then
                ImporterEngine?.SharedLogging?.Add(AppLogItemStruct.SourceTypeEnum.System, MyriadDatabaseCore6.My.Resources.RemoteResources.RemoteShutdownRequestText, "")
            End If
        Catch ex As Exception
        End Try

        If _IsShutdown Then
            ExitMethod2(, "Already shutdown")
            Exit Function
        End If
        _IsShutdown = True

        Console.WriteLine(MyriadDatabaseCore6.My.Resources.ImporterGroupResources.ShuttingDownImporterEngineText)
        If ImporterEngine IsNot Nothing Then
            Await ImporterEngine.ShutdownAsync()
            ' Clearing the engine also makes the media action handler stop sending messages.
            ImporterEngine = Nothing
        End If

        Try
            My.Settings.Save()
        Catch ex As Exception
        End Try

        Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.ClosingMyriadDatabaseText)
        If MyriadDatabase IsNot Nothing Then
            MyriadDatabase.CloseDatabase()
            MyriadDatabase = Nothing
        End If

        Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.ClosingDirectoryDatabaseText)
        If DirectoryDatabase IsNot Nothing Then
            Try
                Await DirectoryDatabase.CloseDatabaseAsync(CmdLineSilent)
                DirectoryDatabase = Nothing
            Catch ex As Exception
            End Try
        End If

        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.System, "", Localisation.My.Resources.GeneralResources.ClosedFinalTidyupCompleteText)
        ExitMethod2()
        ' Flushing comes after the last log entries, so queued asynchronous debug writes are
        ' written before the application shuts down.
        FlushAsyncLogs()
        Try
            ' Shutdown raises the Exit event. Application_Exit then finds _IsShutdown set and does
            ' nothing.
            My.Application.Shutdown(exitCode)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Catches exits started by the Shutdown calls in Application_Startup, so anything opened
    ''' before a startup failure is still closed. The AlreadyRunning code is excluded.
    ''' </summary>
    Private Async Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        EnterMethod2(, $"Exit Code: {e.ApplicationExitCode}")
        If Not _IsShutdown AndAlso e.ApplicationExitCode <> ExitCodesEnum.AlreadyRunning AndAlso Not ExitInProgress Then
            Await ShutdownApplicationAsync(ExitCodesEnum.Ok, False)
        End If
    End Sub

    Private Sub CancelKeyPressHandler(sender As Object, e As ConsoleCancelEventArgs)
        ' Cancelling the event keeps the process alive so the orderly shutdown can run. The work
        ' is dispatched because CancelKeyPress is raised on a separate thread.
        e.Cancel = True
        Try
            DispatchService.Invoke(Async Sub()
                                       Console.WriteLine(Localisation.My.Resources.GeneralResources.ShuttingDownEllipsisText)
                                       Await ShutdownApplicationAsync(ExitCodesEnum.Ok, False)
                                   End Sub)
        Catch ex As Exception
        End Try
    End Sub

#End Region

    Private WithEvents _AppTimer As Timers.Timer
    ''' <summary>
    ''' Runs on a thread-pool thread about every 30 s, because the one-shot timer is restarted at
    ''' the end.
    ''' </summary>
    Private Sub _AppTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _AppTimer.Elapsed
        Dim firstRun As Boolean = (_TimeSinceLastStatisticsStopwatch Is Nothing)
        ' Send statistics to AppInsights once per hour

        If _TimeSinceLastStatisticsStopwatch Is Nothing OrElse _TimeSinceLastStatisticsStopwatch.Elapsed > STATS_INTERVAL Then
            Dim sharedProps As New Dictionary(Of String, String)
            If firstRun Then
                sharedProps.Add("reason", "firstRun")
            Else
                sharedProps.Add("reason", "periodic")
            End If
            SendApplicationMetricsStatistics(sharedProps)
        End If


        ' Debug cleanup runs once per UTC date, and only on a tick after minute 8 of the hour. For
        ' example, on a new UTC day a tick at 00:05 is skipped and one at 00:09 runs the cleanup
        ' and stores the date. CleanupAsync is not awaited.
        If DebugEnabled And (_LastDebugCleanupDateUtc = Date.MinValue Or Date.UtcNow.Date > _LastDebugCleanupDateUtc) Then
            If Date.UtcNow.Minute > 8 Then
                _LastDebugCleanupDateUtc = Date.UtcNow.Date
                CleanupAsync()
            End If
        End If

        ' Restarting here keeps the 30 s cycle going after each tick.
        _AppTimer.Start()

    End Sub

    Private ReadOnly STATS_INTERVAL As TimeSpan = TimeSpan.FromHours(1)
    Private _TimeSinceLastStatisticsStopwatch As Stopwatch
    ''' <summary>
    ''' Prevents a second send from starting while one is still running.
    ''' </summary>
    Private _SendStatsInProgress As Boolean = False
    Private _LastDebugCleanupDateUtc As Date

    ''' <summary>
    ''' Sends up to two events, each carrying a copy of sharedProps so both include the reason.
    ''' App.Statistics is sent only when an engine exists; App.Settings carries the shared-settings
    ''' values. The stopwatch is stopped during the send and restarted at the end, so the hourly
    ''' interval is measured from the end of the last send.
    ''' </summary>
    Private Sub SendApplicationMetricsStatistics(sharedProps As Dictionary(Of String, String))
        If _SendStatsInProgress Then Exit Sub
        _SendStatsInProgress = True
        If _TimeSinceLastStatisticsStopwatch IsNot Nothing Then _TimeSinceLastStatisticsStopwatch.Stop()

        ' Send the application process stats
        Dim importerProperties As Dictionary(Of String, String)
        Dim importerMeasurements As Dictionary(Of String, Double)
        If _ImporterEngine IsNot Nothing Then
            ' Copying sharedProps keeps the caller's dictionary unchanged and gives each event its
            ' own property set.
            importerProperties = New Dictionary(Of String, String)(sharedProps)
            importerMeasurements = New Dictionary(Of String, Double)
            With _ImporterEngine
                importerMeasurements.Add("TotalNumberGroups", .Groups.Count)
                importerProperties.Add("TotalNumberGroups", .Groups.Count)

                Dim enabledGroups As List(Of MyriadDatabaseCore6.ImporterGroups.ImporterGroup) = .Groups.Where(Function(g) g.IsEnabled).ToList
                importerMeasurements.Add("NumberEnabledGroups", enabledGroups.Count)
                importerProperties.Add("NumberEnabledGroups", enabledGroups.Count)

                ' Enabled groups are counted per source selection type. For example, two groups of
                ' one type and one of another give two measurements, with values 2 and 1. The two
                ' loops below count destination media types and range types the same way.
                For Each groupSourceType In From g In enabledGroups Group g By sType = g.Settings.SourceFileSelectionType Into Group Select sourceType = sType, sourceCount = Group.Count
                    importerMeasurements.Add($"SourceTypeCount.{groupSourceType.sourceType.ToString}", groupSourceType.sourceCount)
                Next

                For Each groupDestMediaType In From g In enabledGroups Group g By mType = g.Settings.DestinationMediaItemType Into Group Select mediaType = mType, typeCount = Group.Count
                    importerMeasurements.Add($"DestMediaTypeCount.{groupDestMediaType.mediaType.ToString}", groupDestMediaType.typeCount)
                Next

                For Each groupDestMediaRangeType In From g In enabledGroups Group g By sType = g.Settings.DestinationMediaRangeType Into Group Select destMediaRangeType = sType, destinationCount = Group.Count
                    importerMeasurements.Add($"DestMediaRangeTypeCount.{groupDestMediaRangeType.destMediaRangeType.ToString}", groupDestMediaRangeType.destinationCount)
                Next

            End With

            AppMetrics.TrackEvent("App.Statistics", importerProperties, importerMeasurements)
        End If

        Dim databaseProperties As New Dictionary(Of String, String)(sharedProps)
        ' SharedSettings is always assigned before the timer first starts, since startup returns
        ' earlier whenever StartApplicationAsync fails.
        SharedSettings.FillMetricsStatistics(databaseProperties)
        AppMetrics.TrackEvent("App.Settings", databaseProperties, Nothing)

        If _TimeSinceLastStatisticsStopwatch Is Nothing Then
            _TimeSinceLastStatisticsStopwatch = Stopwatch.StartNew
        Else
            _TimeSinceLastStatisticsStopwatch.Restart()
        End If
        _SendStatsInProgress = False
    End Sub

End Class
