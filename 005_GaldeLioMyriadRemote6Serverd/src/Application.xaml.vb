Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DispatchService
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad4
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Configuration
Imports System.Net
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadPlayoutCore6

Partial Public Class Application

  ''' <summary>
  ''' Connection string handed to both AppMetrics.InitializeApplication and
  ''' Metrics.InitializeLiveMetrics during startup, so both telemetry channels report to the same
  ''' destination.
  ''' </summary>
  Private Const MYRIADRESD_APPINSIGHTS_APP_CONNSTRING As String = "InstrumentationKey=00000000-0000-0000-0000-000000000000;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/"
  Private Const MYRIADRESD_RAYGUN_APIKEY As String = "YOUR_RAYGUN_API_KEY"

  ''' <summary>
  ''' Filled from the /LaunchValidationKey command-line argument in Application_Startup. Within this
  ''' class it is only assigned and never read.
  ''' </summary>
  Friend Property LaunchValidationKey As String

  ''' <summary>
  ''' Set only when AzureStorage.SetStationKey accepts the /AzureStation value.
  ''' StartApplicationAsync then builds its settings from AzureStorage.CurrentSettings instead of
  ''' loading a local profile.
  ''' </summary>
  Friend _IsAzureStation As Boolean
  ''' <summary>
  ''' Deserialised from the station's RESSettings JSON. It can stay Nothing, so every reader checks
  ''' it first. It feeds the debug configuration in Startup and the logging level and cache size in
  ''' StartApplicationAsync.
  ''' </summary>
  Friend AzureResSettings As AzResSettings

  ''' <summary>
  ''' Created when the field is initialised. Telemetry is only wired up later, when Startup calls
  ''' InitializeApplication after the disk-space check.
  ''' </summary>
  Public AppMetrics As New Metrics(Me, False)

  ''' <summary>
  ''' Assigned in StartApplicationAsync from the shared settings' log path for the remote edit
  ''' server. It is empty until that call.
  ''' </summary>
  Public LoggingBasePath As String

  ''' <summary>
  ''' Becomes True only when a tunnel executable was found and an API key is known, which are the
  ''' same conditions that lead to the first LaunchTunnelApplication call.
  ''' </summary>
  Friend AnywhereTunnelAppAvailable As Boolean
  Friend AnywhereTunnelServiceExePath As String

#Region "Anywhere Tunnel"

  ''' <summary>
  ''' The key is taken from /AnywhereAPIKey first. Otherwise it comes from the Azure secret read in
  ''' StartApplicationAsync, or from the station lookup in Startup. While it is empty the tunnel is
  ''' never launched.
  ''' </summary>
  Private _AnywhereTunnelApiKey As String
  ''' <summary>
  ''' Comes from /AnywhereRegion. When it is non-empty it overrides any region read from the Azure
  ''' secret.
  ''' </summary>
  Private _AnywhereTunnelRegion As String

  ''' <summary>
  ''' Declared WithEvents so the Handles clauses below follow whichever Process instance is
  ''' currently assigned. Assigning Nothing detaches them.
  ''' </summary>
  Private WithEvents _AnywhereTaProcess As Process

  ''' <summary>
  ''' Forwards each redirected stdout line into the shared log at info level. It does nothing until
  ''' RemoteEditEngine.Current and its logging exist. At end of stream e.Data is Nothing and is
  ''' passed on unchanged.
  ''' </summary>
  Private Sub _AnywhereTaProcess_OutputDataReceived(sender As Object, e As DataReceivedEventArgs) Handles _AnywhereTaProcess.OutputDataReceived

    RemoteEditEngine.Current?.SharedLogging?.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.AnywhereTunnel, AppLogItemStruct.InfoLevel, e.Data))

  End Sub

  ''' <summary>
  ''' Same as the output handler, but stderr lines are logged at warning level.
  ''' </summary>
  Private Sub _AnywhereTaProcess_ErrorDataReceived(sender As Object, e As DataReceivedEventArgs) Handles _AnywhereTaProcess.ErrorDataReceived

    RemoteEditEngine.Current?.SharedLogging?.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.AnywhereTunnel, AppLogItemStruct.WarnLevel, e.Data))

  End Sub

  ''' <summary>
  ''' Restarts the tunnel when it exits unexpectedly. Both flags are checked so that the exit caused
  ''' by Ctrl+C or by ShutdownApplicationAsync does not spawn a new process. This event is raised on
  ''' a thread-pool thread, not the dispatcher.
  ''' </summary>
  Private Sub _AnywhereTaProcess_Exited(sender As Object, e As EventArgs) Handles _AnywhereTaProcess.Exited

    If Not _ExitIsPending AndAlso Not _ExitInProgress Then

      ' Releases the dead process before LaunchTunnelApplication replaces the field with a new
      ' instance.
      _AnywhereTaProcess?.Dispose()
      _AnywhereTaProcess = Nothing

      RemoteEditEngine.Current?.SharedLogging?.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.None, vbNullString, My.Resources.GeneralResources.AnywhereTunnelProcessHasExitedRestartingText))

      LaunchTunnelApplication()

    End If

  End Sub

  ''' <summary>
  ''' Starts the tunnel executable with its output redirected into the shared log. It relies on
  ''' AnywhereTunnelServiceExePath and on config.json having been written beside the exe by Startup.
  ''' Failures are only written to the console; no exception leaves this method.
  ''' </summary>
  Private Sub LaunchTunnelApplication()

    ' Cleared first so that a failure while building the start info does not leave the previous,
    ' disposed instance in the field.
    _AnywhereTaProcess = Nothing

    Try

      ' UseShellExecute must be False for stdout and stderr redirection to work. The working
      ' directory is the exe's folder, which is where Startup writes config.json.
      Dim _processStartInfo = New ProcessStartInfo() With {
        .FileName = AnywhereTunnelServiceExePath,
        .WorkingDirectory = Path.GetDirectoryName(AnywhereTunnelServiceExePath),
        .UseShellExecute = False,
        .RedirectStandardOutput = True,
        .RedirectStandardError = True
      }

      ' Only in Trace debug mode does the child process get a DEBUG environment variable, which
      ' turns on its extra logging.
      If DebugMode = DebugMode.Trace Then
        _processStartInfo.EnvironmentVariables("DEBUG") = "br:*"
      End If

      Dim _message As String =
        My.Resources.GeneralResources.StartingAnywhereTunnelProcessColonText

      RemoteEditEngine.Current?.SharedLogging?.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.AnywhereTunnel, vbNullString, _message))

      ' EnableRaisingEvents is required for the Exited event, which drives the automatic restart.
      _AnywhereTaProcess = New Process() With {
        .StartInfo = _processStartInfo,
        .EnableRaisingEvents = True
      }

      ' The asynchronous line reads can only begin after a successful Start. They are what raise
      ' the OutputDataReceived and ErrorDataReceived handlers above.
      If _AnywhereTaProcess.Start() Then
        _AnywhereTaProcess.BeginOutputReadLine()
        _AnywhereTaProcess.BeginErrorReadLine()
      End If

    Catch _Exception As Exception

      Console.WriteLine(ReportError(String.Format("starting the Anywhere Tunnel process in '{0}'", AnywhereTunnelServiceExePath), _Exception))

    End Try

  End Sub

  ''' <summary>
  ''' Asks a running tunnel to stop by POSTing an empty JSON object to its local management
  ''' endpoint. Startup calls it to clear an orphan from an earlier run, and shutdown calls it
  ''' before waiting for the process.
  ''' </summary>
  Private Sub RequestTunnelApplicationShutdown()

    Try

      Dim _content As String = (New JObject).ToString()

      ' The port here must match conf.hosted.managementPort, which Startup writes into
      ' config.json.
      Dim _request As HttpWebRequest = WebRequest.Create("http://localhost:6015/_Kill")
      _request.Method = "POST"

      Using _streamWriter As StreamWriter = New StreamWriter(_request.GetRequestStream())
        _streamWriter.Write(_content)
      End Using

      ' The response body is read and discarded; only a completed request matters.
      Dim _Response As HttpWebResponse = _request.GetResponse()

      Using _streamReader As StreamReader = New StreamReader(_Response.GetResponseStream())
        _streamReader.ReadToEnd()
      End Using


    Catch _webException As WebException When _webException.HResult = -2146233079
      'If we expect it, just ignore - The remote name could not be resolved (not responding)
    Catch _Exception As Exception

      ' Errors other than the ignored WebException are reported with the third argument set to
      ' True, and the caller carries on.
      ReportError("closing Tunnel Applications", _Exception, True)

    End Try

  End Sub

#End Region

#Region "CommandLine"
  ''' <summary>
  ''' Startup forces this to True before anything else. It is then passed as the silent flag to
  ''' every library call that accepts one.
  ''' </summary>
  Public CmdLineSilent As Boolean = False

#End Region

  ''' <summary>
  ''' Both constants are passed to the ProductInfo that OpenDirectoryDatabaseAsync builds.
  ''' </summary>
  Public Const MYRIADRES_DIRECTORY_APPNAME As String = "Myriad Remote Edit Server v6"
  Public Const MYRIADRES_PRODUCT_ID As Integer = 10109

#Region "Shared Instances"
  ''' <summary>
  ''' Replaced by the RESSettings instance built in StartApplicationAsync. The initial default
  ''' object is only in effect until that happens.
  ''' </summary>
  Public Property RemoteEditServerSettings As New RESSettings

  ''' <summary>
  ''' Stays Nothing if opening the directory database throws. Startup checks it before calling
  ''' LogApplicationLoadedAsync.
  ''' </summary>
  Public WithEvents DirectoryDatabase As DirectoryDatabase

  ''' <summary>
  ''' A list of temporary file paths. ClearTempFiles locks on this list instance while it prunes it.
  ''' </summary>
  Public Property TempConversionFiles As New List(Of String)

#End Region

#Region "Gracefull Exit"
  ''' <summary>
  ''' A one-shot timer (AutoReset False) that _PeriodicTimer_Elapsed restarts at its end, so two
  ''' runs never overlap.
  ''' </summary>
  Private WithEvents _PeriodicTimer As System.Timers.Timer

  ''' <summary>
  ''' Set by CancelKeyPressHandler before shutdown is dispatched. This stops the tunnel Exited
  ''' handler from restarting the process in the gap before ExitInProgress becomes True.
  ''' </summary>
  Private _ExitIsPending As Boolean
  Private _ExitInProgress As Boolean

  ''' <summary>
  ''' Guards ShutdownApplicationAsync so it runs only once. Only code in this assembly can set it.
  ''' </summary>
  Public Property ExitInProgress As Boolean
    Get
      Return _ExitInProgress
    End Get
    Friend Set
      If Not _ExitInProgress = Value Then
        _ExitInProgress = Value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Holding the delegate in a field keeps it from being garbage collected while native code still
  ''' holds the pointer registered through SetConsoleCtrlHandler.
  ''' </summary>
  Private _ConsoleHandler As PHANDLER_ROUTINE

  ''' <summary>
  ''' Called by Windows on console control events such as closing the window. Shutdown is run
  ''' synchronously so teardown finishes before the handler returns. Returning True tells Windows
  ''' the event was handled.
  ''' </summary>
  Public Function ConsoleHandler(ctrlType As CtrlTypes) As Boolean

    GC.KeepAlive(_ConsoleHandler)

    If Not ExitInProgress Then
      Try
        Console.WriteLine(My.Resources.GeneralResources.RequestingApplicationShutdown0EllipsisText, ctrlType.ToString())
        ' Blocks on the asynchronous shutdown. Any exception is swallowed so the handler still
        ' returns True.
        ShutdownApplicationAsync(ExitCodesEnum.Ok, False).GetAwaiter().GetResult()
        Console.WriteLine(My.Resources.GeneralResources.ApplicationShutdownCompleteText)
      Catch ex As Exception

      End Try
    End If

    Return True

  End Function

  ''' <summary>
  ''' Runs startup in a fixed order: settings upgrade, console handlers, debug setup, Azure station
  ''' settings, single-instance and disk checks, metrics, profile and database selection, directory
  ''' database, engine start, feature check, tunnel launch, and finally the periodic timer. Each
  ''' fatal step calls Shutdown with its own exit code and exits. Because this is an Async Sub, WPF
  ''' regains control at the first Await.
  ''' </summary>
  Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

    ' Forced on so that none of the library calls below prompt the user.
    CmdLineSilent = True

    'ensure settngs are migrated when necessary
    If My.Settings.UpgradeRequired Then
      Try
        ' Upgrade carries over the previous version's user settings. Clearing the flag and saving
        ' makes the migration happen once per new version.
        My.Settings.Upgrade()
        My.Settings.UpgradeRequired = False
        My.Settings.Save()
      Catch ex As Exception

      End Try
    End If

    _ConsoleHandler = New PHANDLER_ROUTINE(AddressOf ConsoleHandler)

    SetConsoleCtrlHandler(_ConsoleHandler, True)

    ' The configuration is built now but only applied by InitDebug further down, which gives the
    ' Azure settings a chance to override it first.
    Dim _DebugConfig = New DebugConfig("", Environment.GetCommandLineArgs.ToList, Nothing, Nothing) With {
      .SuppressAllMessages = True
    }

    Console.Title = String.Format("{0} v{1}", Info.ProductName, Info.Version)

    Console.WriteLine(My.Resources.ServiceDaemonResources.StartingResDaemonV0Text, Info.Version)
    Console.WriteLine(My.Resources.DatabaseResources.CommandLineColon0Text, Environment.CommandLine)

    LaunchValidationKey = GetArgStringSection(Environment.GetCommandLineArgs, "/LaunchValidationKey")

    ' Reads /AzureStation=value. If the value is missing or rejected by SetStationKey, startup
    ' takes the local profile path.
    Dim stationKey As String = GetStringSection2(Environment.CommandLine, "/AzureStation", "=", False, " ", True)
    ' Defaults to Profile1 when absent. StartApplicationAsync parses /Profile again and applies
    ' the same default.
    Dim ProfileName As String = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
    If (String.IsNullOrWhiteSpace(ProfileName)) Then
      ProfileName = "Profile1"
    End If
    If (AzureStorage.SetStationKey(stationKey)) Then

      _IsAzureStation = True
      Console.WriteLine()
      Console.WriteLine(My.Resources.DatabaseResources.LookingForAzureSettingsForStation0EllipsisText, stationKey)
      Console.WriteLine()

      ' A Nothing result or a failed connection ends the app with SharedSettingsLoadFailed. This
      ' happens before InitDebug, so the console is the only place the message appears.
      Dim success = Await AzureStorage.ConnectToAzureAsync(True, ProfileName, AzureInfo.GetVaultTenantId(), AzureInfo.GetVaultAppId(), AzureInfo.GetVaultPassword, CmdLineSilent)
      If (success Is Nothing OrElse success.Result = False) Then
        Console.ForegroundColor = ConsoleColor.Red
        ' Appending an empty string prints a blank line rather than failing when success is
        ' Nothing.
        Console.WriteLine(success?.FailOrExceptionMessage() & "")
        Shutdown(ExitCodesEnum.SharedSettingsLoadFailed)
        Exit Sub
      End If

      ' The station's culture is applied before any further output.
      HelperWpf.SetApplicationDefaultCulture(AzureStorage.CurrentSettings.CultureCode)


      Try

        Dim resSettings = AzureStorage.CurrentSettings.RESSettings

        ' Malformed JSON throws and ends the app with PlayoutSettingsLoadFailed. JSON that
        ' deserialises to Nothing leaves the debug defaults untouched and startup continues.
        AzureResSettings = JsonConvert.DeserializeObject(Of AzResSettings)(resSettings)
        If AzureResSettings IsNot Nothing Then
          _DebugConfig.ForceDebugMode = AzureResSettings.DebugMode
          _DebugConfig.AsynchronousWriteMode = AzureResSettings.DebugAsynchronousWriteMode
          ' The `> ""` comparison is True only for a non-empty string, because VB treats Nothing
          ' as an empty string. For example, Nothing > "" is False and "C:\Logs" > "" is True.
          ' This file uses the idiom throughout as a not-empty test.
          If AzureResSettings.DebugPath > "" Then
            _DebugConfig.DebugFilesPath = AzureResSettings.DebugPath
          End If
          If AzureResSettings.LogToConsole Then
            _DebugConfig.LogToConsole = True
          End If
        End If

      Catch ex As Exception

        Console.ForegroundColor = System.ConsoleColor.Red

        Console.WriteLine(String.Format(My.Resources.DatabaseResources.FailedAzureRessettingsDoesNotContainValidDataColonText, ex.Message))

        Shutdown(ExitCodesEnum.PlayoutSettingsLoadFailed)
        Exit Sub

      End Try


    End If

    ' Registers the Ctrl+C handler so that a break starts an orderly shutdown instead of killing
    ' the process.
    AddHandler Console.CancelKeyPress, AddressOf CancelKeyPressHandler

    ' Applies the final debug configuration. EnterMethod here pairs with the ExitMethod at the end
    ' of Startup.
    InitDebug(_DebugConfig, True)
    EnterMethod()

    ' A second instance exits with AlreadyRunning. Application_Exit skips shutdown work for that
    ' code.
    If IsApplicationAlreadyRunning(CmdLineSilent) Then
      Shutdown(ExitCodesEnum.AlreadyRunning)
      Exit Sub
    End If

#Region "Shutdown Application"


#Region "Handle unhandled exception"
    ' Unhandled exceptions are only logged here; registering this handler does not stop the
    ' process from terminating.
    AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomainUnhandledException
#End Region

#End Region

    Append("Setting library debug modes")

    ' Each library receives the same SharedConfig, so they all share one debug setting.
    CommonShared.SetDebugMode(SharedConfig)
    CommonShared.SetDebugMode(SharedConfig)
    DirectoryShared.SetDebugMode(SharedConfig)
    MediaEngCoreShared.SetDebugMode(SharedConfig)
    DbCoreShared.SetDebugMode(SharedConfig)
    PlayoutCoreShared.SetDebugMode(SharedConfig)
    MyriadRemoteShared.SetDebugMode(SharedConfig)

    ' 536870912 bytes is 512 × 1024 × 1024, which is 512 MiB of free system disk required to
    ' continue.
    If Not CheckAvailableSystemDiskSpace(536870912L, CmdLineSilent) Then
      Shutdown(ExitCodesEnum.NotEnoughDiskSpace)
      Exit Sub
    End If

    'Initialise Metrics

    AppMetrics.InitializeApplication(New Metrics.InitMetricsParams(MYRIADRESD_APPINSIGHTS_APP_CONNSTRING, MYRIADRESD_RAYGUN_APIKEY, True), "MyriadRES6d")
    Metrics.InitializeLiveMetrics(New Metrics.InitLiveMetricsParams(MYRIADRESD_APPINSIGHTS_APP_CONNSTRING, "YOUR_LIVE_METRICS_AUTH_KEY"))
    ' Uses the machine name as the Raygun user id, so reports group by machine.
    Metrics.SetRaygunUserId(My.Computer.Name)

    ' StartApplicationAsync settles the profile, settings, SQL server and database. Any code other
    ' than Ok ends startup.
    Dim _ExCode = Await StartApplicationAsync()

    If _ExCode <> ExitCodesEnum.Ok Then
      Shutdown(_ExCode)
      Exit Sub
    End If

    'Check for New TX1 Tools Icons
    Dim _iconsExportVersion As Version = Nothing
    ' The icon export runs when the stored version is missing or unparsable, or when it is lower
    ' than the running assembly version. An equal or newer stored version jumps straight past the
    ' export.
    If (Version.TryParse(My.Settings.LastIconsExportVersion, _iconsExportVersion)) Then
      If Info.Version <= _iconsExportVersion Then
        GoTo skip_icons_export
      End If
    End If

    'Update MyriadNews Icons
    Await MyriadNewsDatabase4.CopyNewsCategoryIconsTo(Path.Combine(SharedSettings.FileLocations.News, "Icons"))
    ' Both exports write into the same News\Icons folder.
    Await NewsDatabase.ExportNewsCategoryIconsToFolder(Path.Combine(SharedSettings.FileLocations.News, "Icons"))

    'Save icon export version
    My.Settings.LastIconsExportVersion = Info.Version.ToString
    ' The version is recorded only after both exports. A failed Save is ignored, which means the
    ' export simply repeats on the next start.
    Try
      My.Settings.Save()
    Catch
    End Try

' Reached either after the export or directly through the GoTo.
skip_icons_export:
    Try
      ' A failure here is logged but not fatal. If the open throws, DirectoryDatabase stays
      ' Nothing and the engine still starts.
      Await OpenDirectoryDatabaseAsync()
    Catch ex As Exception
      ReportError(My.Resources.DatabaseResources.OpeningTheDirectoryDatabaseErrorText, ex, False)

    End Try

    ' The engine is created on the startup dispatcher with the settings finalised by
    ' StartApplicationAsync. The tunnel log handlers and ShutdownApplicationAsync both reach it
    ' through Current.
    RemoteEditEngine.Current = New RemoteEditEngine(System.Windows.Threading.Dispatcher.CurrentDispatcher, RemoteEditServerSettings, CmdLineSilent)

    If Not DirectoryDatabase Is Nothing Then
      ' The second argument is True when the app is not connected to Azure.
      Await DirectoryDatabase.LogApplicationLoadedAsync(Info, Not AzureStorage.IsConnected)
    End If

    Console.WriteLine(My.Resources.RESStringResources.StartingRemoteEditServerEngineEllipsisText)

    ' Any result other than Starting counts as failure. ShutdownApplicationAsync is awaited here,
    ' rather than calling Shutdown, so the partly started engine is also torn down.
    Dim _mexecode = Await RemoteEditEngine.Current.StartAsync()
    If _mexecode <> MyriadMediaEngineCore6.ExitCodesEnum.Starting Then
      Console.ForegroundColor = ConsoleColor.Red
      Console.WriteLine(My.Resources.RESStringResources.FailedToStartRemoteEditEngineColonText, _mexecode)
      Await ShutdownApplicationAsync(ExitCodesEnum.LoadMediaEngineFailed, False)
      Exit Sub
    End If

    ' If the station has no enabler code the app closes, still with exit code Ok.
    Dim _EnablerCodeInfo As Stations.StationEnablerCodeInfo = Await RemoteEditEngine.Current.InternalMyriadDatabase.ReadStationEnablerCodeAsync(AzureStorage.StationId, False, False, CmdLineSilent)

    If _EnablerCodeInfo Is Nothing Then
      Console.ForegroundColor = ConsoleColor.Red
      Console.WriteLine(String.Format(My.Resources.GeneralResources.ValueCannotBeOpenedBecauseDoesNotHaveValidFeaturesCodeText, RemoteEditEngine.Current.InternalMyriadDatabase?.DatabaseDescription?.Description))
      Await Me.ShutdownApplicationAsync(ExitCodesEnum.Ok, False)
      Exit Sub
    End If

#Region "Anwhere Tunnel Api Key"

    ' In Azure mode the key already came from the secret read in StartApplicationAsync. A
    ' command-line key always wins. The station-info lookup only runs when the app is not on Azure
    ' and no key is known yet.
    Dim _apiKey = GetStringSection2(Environment.CommandLine, "/AnywhereAPIKey", "=", False, " ", True)
    _AnywhereTunnelRegion = GetStringSection2(Environment.CommandLine, "/AnywhereRegion", "=", False, " ", True)

    If _apiKey > "" Then
      _AnywhereTunnelApiKey = _apiKey
    ElseIf Not AzureStorage.IsConnected AndAlso String.IsNullOrWhiteSpace(_AnywhereTunnelApiKey) Then
      Dim _stationInfo = Await RemoteEditEngine.Current.InternalMyriadDatabase.ReadStationInfoAsync(0, True)
      If _stationInfo?.BRApiKey > "" Then
        Dim _anywhereInfo = Await GarnoBex.ReadStationAnywhereInformationAsync(_stationInfo.BRApiKey)
        If _anywhereInfo?.Result?.AnywhereAPIKey > "" Then
          _AnywhereTunnelApiKey = _anywhereInfo?.Result?.AnywhereAPIKey
        End If
      End If
      ' A missing key only produces a warning. Startup continues, and the tunnel block below is
      ' skipped.
      If String.IsNullOrWhiteSpace(_AnywhereTunnelApiKey) Then
        Console.ForegroundColor = ConsoleColor.Yellow
        Console.WriteLine(My.Resources.RESStringResources.NoAnywhereApiKeyUseCommandLinePromptText)
        Console.ResetColor()
      End If
    End If

#End Region


#Region "Start Anywhere Tunnel Application"
    ' The registry value picks the tunnel folder. If it is empty, the Tools\AnywhereService folder
    ' under the application directory is used.
    Dim _appLocation = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio\Tools\Myriad v6\AnywhereTunnel", "AppLocation", "")
    If String.IsNullOrWhiteSpace(_appLocation) Then
      _appLocation = IO.Path.Combine(Info.DirectoryPath, "Tools", "AnywhereService")
    End If
    ' Takes the last file matching the pattern, in the order GetFiles returns. The result is
    ' Nothing when the folder does not exist.
    Dim _appExePath As String = If(Directory.Exists(_appLocation), Directory.GetFiles(_appLocation, "anywhere-tunnel-win*.exe", SearchOption.TopDirectoryOnly).LastOrDefault(), Nothing)

    ' Both an executable and an API key are needed before the tunnel is configured or started.
    If CheckFileExists(_appExePath) AndAlso _AnywhereTunnelApiKey > "" Then

      Append("Closing any orphaned Anywhere Tunnel Applications")
      Console.WriteLine(My.Resources.GeneralResources.ClosingAnyOrphanedAnywhereTunnelApplicationsText)
      ' Stops any tunnel left over from an earlier run before a new one is launched.
      RequestTunnelApplicationShutdown()

      AnywhereTunnelServiceExePath = _appExePath
      AnywhereTunnelAppAvailable = True

      ' Management port 6015 must match the URL in RequestTunnelApplicationShutdown. The forwarded
      ' port follows the rule RunRESConfigTool uses: ForceHttpModePort when positive, else
      ' WebControlPort. For example, in Azure mode with no forced port, StartApplicationAsync set
      ' 6946, so the port is 6946 and HTTPS is disabled.
      Dim conf = New AnywhereTunnelConfig.Config
      With conf
        .hosted.managementPort = 6015
        .anywhere.port = "8879"
        With .res
          .port = If(RemoteEditEngine.ForceHttpModePort > 0, RemoteEditEngine.ForceHttpModePort, RemoteEditServerSettings.WebControlPort)
          If AzureStorage.IsConnected OrElse RemoteEditEngine.ForceHttpModePort > 0 Then
            .disableHTTPS = True
          End If
        End With
      End With

      conf.hosted.apiKey = _AnywhereTunnelApiKey

      ' The region is chosen in this order: command line, then Azure secret, then the config
      ' default.
      If AzureStorage.IsConnected Then
        Dim _azureApiRegion = Await AzureStorage.ReadSecretAsync("AnywhereRegion")
        If _azureApiRegion?.Result > "" Then
          conf.hosted.regionName = _azureApiRegion?.Result
        End If
      End If

      If _AnywhereTunnelRegion > "" Then
        conf.hosted.regionName = _AnywhereTunnelRegion
      End If

      Console.WriteLine(String.Format(My.Resources.RESStringResources.StartingAnywhereTunnelAppValuesText, _appExePath, conf.hosted.regionName))

      ' Written into the exe folder, which LaunchTunnelApplication uses as the process working
      ' directory.
      Dim jsonSettingsPath = IO.Path.Combine(_appLocation, "config.json")

      ' If the write fails, the error is reported but the launch is still attempted.
      Try
        Dim jsonSettings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented}
        File.WriteAllText(jsonSettingsPath, JsonConvert.SerializeObject(conf, jsonSettings))
      Catch ex As Exception
        Console.WriteLine(ReportError($"writing the Anywhere Tunnel Config to '{jsonSettingsPath}'", ex, True))
      End Try

      LaunchTunnelApplication()

    End If

#End Region

    Append(String.Format("Enabled Features: '{0}'", _EnablerCodeInfo?.AvailableFeaturesLine))
    Console.Write(My.Resources.GeneralResources.EnabledFeaturesColonText)
    Console.ForegroundColor = ConsoleColor.Green
    Console.WriteLine("{0}", _EnablerCodeInfo?.AvailableFeaturesLine)
    Console.ResetColor()

    ' The task scheduler is started only in Azure mode, and only when at least one station has the
    ' RES features enabled.
    If AzureStorage.IsConnected Then
      Dim _SharedStations = Await RemoteEditEngine.Current.InternalMyriadDatabase.ReadAnyFeaturesEnabledStationsAsync(StationInfo.StationTypeEnum.NotDefined, Stations.EnablerCodeFeaturesFlags.RequiredRESFeaturesMask)

      Dim _RadioStations As List(Of StationInfo) = _SharedStations?.Result

      If Not _RadioStations Is Nothing AndAlso _RadioStations.HasItems Then
        Await RemoteEditEngine.Current.TaskManager.StartupTaskSchedulerAsync(RemoteEditEngine.Current.InternalMyriadDatabase, DirectoryDatabase, True)
      End If

    End If

    ' Runs every 10 minutes. The handler restarts the timer itself, because AutoReset is off.
    _PeriodicTimer = New System.Timers.Timer(TimeSpan.FromMinutes(10).TotalMilliseconds) With {
      .AutoReset = False
    }

    _PeriodicTimer.Start()

    AppMetrics.ApplicationStartupFinished()

    ExitMethod()

  End Sub

  ''' <summary>
  ''' Runs on a thread-pool thread. Debug cleanup happens at most once per UTC day, on the first
  ''' tick after minute 8 of an hour. For example, a tick at 00:05 UTC on a new day is skipped and
  ''' one at 00:15 runs and stamps the date. Temp files older than one hour are removed on every
  ''' tick.
  ''' </summary>
  Private Sub _PeriodicTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _PeriodicTimer.Elapsed

    If DebugEnabled = True And (_LastDebugCleanupDateUtc = Date.MinValue Or Date.UtcNow.Date > _LastDebugCleanupDateUtc) AndAlso Date.UtcNow.Minute > 8 Then
      _LastDebugCleanupDateUtc = Date.UtcNow.Date
      CleanupAsync()
    End If

    ClearTempFiles(TimeSpan.FromHours(1))

    ' Restarting the timer here keeps the 10-minute cycle going.
    _PeriodicTimer.Start()

  End Sub

  ''' <summary>
  ''' Opens the directory database, checks its security areas and creates a default user when no
  ''' contacts can log in. A failed security check returns False before the field is assigned. A
  ''' plain open failure still assigns the unopened database. Exceptions go to the caller.
  ''' </summary>
  Private Async Function OpenDirectoryDatabaseAsync() As Task(Of Boolean)

    Try

      Dim _ProductInfo = New ProductInfo("NoLicense", "NOPSQUID", MYRIADRES_DIRECTORY_APPNAME, MYRIADRES_PRODUCT_ID)
      Dim _DirectoryDb = New Directory6.DirectoryDatabase(_ProductInfo)
      Dim _Opened As Boolean

      With _DirectoryDb
        ' Loads the profile named in SharedSettings, so this method must run after
        ' StartApplicationAsync has set SharedSettings.
        .LoadProfile(SharedSettings.ProfileName, False)
        .SqlConnectionSettings = New SqlConnectionSettings(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
        ' The custom name applies only when the flag is on and the name is non-empty.
        If SharedSettings.FileLocations.UseCustomDirectoryName AndAlso SharedSettings.FileLocations.CustomDirectoryName > "" Then
          _DirectoryDb.DatabaseName = SharedSettings.FileLocations.CustomDirectoryName
        End If
        Console.WriteLine(My.Resources.DatabaseResources.UserDatabaseColonText, _DirectoryDb.DatabaseName)
        _Opened = Await .OpenDefaultDatabaseAsync(True, CmdLineSilent)
      End With

      If _Opened Then

        If Await DbCoreShared.CheckDirectoryAppSecurityAreas(_DirectoryDb, CmdLineSilent) <> MyriadMediaEngineCore6.ExitCodesEnum.Starting Then
          Return False
        End If

        ' When there are zero login-enabled contacts, a default account is created. Its success
        ' message prints in green and a failure message in yellow.
        If Await _DirectoryDb.ReadNumberLoginEnabledContactsAsync(True, CmdLineSilent) = 0 Then

          Dim _UserResult = Await DbCoreShared.CreateDefaultUserAccountFromAzureAsync(_DirectoryDb, CmdLineSilent)

          If _UserResult IsNot Nothing Then
            If _UserResult.Result > "" Then
              Console.ForegroundColor = ConsoleColor.Green
              Console.WriteLine(_UserResult.Result)
            ElseIf _UserResult.FailOrExceptionMessage() > "" Then
              Console.ForegroundColor = ConsoleColor.Yellow
              Console.WriteLine(_UserResult.FailOrExceptionMessage())
            End If
            Console.ResetColor()
          End If

        End If

      End If

      DirectoryDatabase = _DirectoryDb
      Return _Opened

    Catch ex As Exception
      Throw
    End Try

  End Function

  ''' <summary>
  ''' Resolves the profile, builds the remote edit settings from Azure or from the local profile,
  ''' tests the SQL server and picks the database. It returns the exit code that Startup acts on.
  ''' </summary>
  Private Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)

    Console.WriteLine(My.Resources.GeneralResources.SelectingProfileEllipsisText)

    Dim _ProfileName As String = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
    If _ProfileName = "" Then
      _ProfileName = "Profile1"
    End If

    Console.WriteLine(String.Format(My.Resources.GeneralResources.ProfileColonText, _ProfileName))

    ' The local files directory for the profile must exist before anything else is loaded.
    If Not SharedMethods.CreateDirectory(MediaEngCoreShared.GetMyriadLocalFilesDirectory(_ProfileName, MediaEngCoreShared.MyriadVersionEnum.Myriad6), CmdLineSilent) Then
      ExitMethod("The Local Directory could not be created")
      Return ExitCodesEnum.NoProfileSelected
    End If

    ' Val returns 0 for a missing or non-numeric value, so 0 means no forced port. For example,
    ' /ForceHttpModePort=8080 gives 8080 and a missing switch gives 0.
    RemoteEditEngine.ForceHttpModePort = CInt(Val(GetStringSection2(Environment.CommandLine, "/ForceHttpModePort", "=", False, " ", True)))

    Dim _RESSettings = New RESSettings

    ' Azure stations get fixed values: 500 connections, web control port 6946 and the IP rate
    ' limiter. Only the logging level and cache size come from AzureResSettings.
    If _IsAzureStation Then

      With AzureStorage.CurrentSettings
        Console.Title = String.Format("{0} v{1} - '{2}'", Info.ProductName, Info.Version, AzureStorage.StationName)
        If .SharedSettings IsNot Nothing Then
          ' Stamps the chosen profile onto the station's settings so that
          ' OpenDirectoryDatabaseAsync loads the same profile.
          .SharedSettings.ProfileName = _ProfileName
        End If
        ' If the station supplied no shared settings, this assigns Nothing and the local load
        ' below runs.
        SharedSettings = .SharedSettings
        _RESSettings.DirectoryDatabaseName = .DatabasesLocationSettings.directoryDatabaseName
        _RESSettings.SingleDatabaseName = .DatabasesLocationSettings.databaseName
        _RESSettings.MaxConnections = 500
        _RESSettings.WebControlPort = 6946
        _RESSettings.Security.UseIpRateLimiter = True
        If AzureResSettings IsNot Nothing Then
          _RESSettings.LoggingLevel = AzureResSettings.loggingLevel
          Console.WriteLine(My.Resources.GeneralResources.LoggingLevelColonText, _RESSettings.LoggingLevel)
          _RESSettings.MaxCacheSizeBytes = AzureResSettings.MaxCacheSizeBytes
        End If
        ' A staging-directory failure is only printed.
        Dim _StagingResult = _RESSettings.CreateStagingDirectory()
        If Not _StagingResult.Result Then
          Console.WriteLine(String.Format(My.Resources.DatabaseResources.FailedToCheckStagingDirectoryColonText, _StagingResult?.ToString()))
        Else
          Console.WriteLine(My.Resources.GeneralResources.StagingDirectoryColonText, _RESSettings.StagingDirectory)
        End If
      End With

      Try
        ' Errors reading the secret are swallowed. The key then keeps whatever value it already
        ' had.
        Dim _ApiKeyResult = Await AzureStorage.ReadSecretAsync("AnywhereApiKey")
        _AnywhereTunnelApiKey = _ApiKeyResult?.Result
        ' Prints the raw value only when it is empty; a non-empty key is shown as asterisks.
        Console.WriteLine(My.Resources.DatabaseResources.AnywhereApiKeyColonText, If(String.IsNullOrEmpty(_AnywhereTunnelApiKey), _AnywhereTunnelApiKey, "********"))

        ' Uses the value of the first configured read key. If there is none, If() falls back to
        ' the tunnel API key. Write keys follow the same rule.
        _RESSettings.OpenApi.ReadKey = If(AzureStorage.CurrentSettings?.PlayoutAPIKeys?.OpenApi?.ReadKeys?.FirstOrDefault().Value, _AnywhereTunnelApiKey)
        _RESSettings.OpenApi.WriteKey = If(AzureStorage.CurrentSettings?.PlayoutAPIKeys?.OpenApi?.WriteKeys?.FirstOrDefault().Value, _AnywhereTunnelApiKey)

        Console.ForegroundColor = ConsoleColor.Magenta
        Console.WriteLine(String.Format(My.Resources.InternetResources.ReadApiKeyColonText, If(String.IsNullOrEmpty(_RESSettings.OpenApi.ReadKey), _RESSettings.OpenApi.ReadKey, "********")))
        Console.ResetColor()
      Catch ex As Exception

      End Try

      Console.WriteLine()

    End If

    ' Reached for local profiles, and also for Azure stations whose settings carried no shared
    ' settings.
    If SharedSettings Is Nothing Then

      Console.WriteLine(My.Resources.DatabaseResources.LoadingSharedSettingsEllipsisText)
      SharedSettings = New SharedSettings

      Dim _LoadResult = SharedSettings.LoadProfile(_ProfileName, False, If(CmdLineSilent, MyriadDatabaseCore6.SharedSettings.LoadProfileReportingLevelFlags.None, MyriadDatabaseCore6.SharedSettings.LoadProfileReportingLevelFlags.All), True)

      ' Only Failed and FileNotFound are fatal. Any other load result continues.
      If _LoadResult = MyriadDatabaseCore6.SharedSettings.LoadSettingsResultEnum.Failed OrElse _LoadResult = MyriadDatabaseCore6.SharedSettings.LoadSettingsResultEnum.FileNotFound Then
        Console.ForegroundColor = ConsoleColor.Red
        Console.WriteLine(String.Format(My.Resources.DatabaseResources.FailedToLoadSharedSettings0From1Text, EnumFunctions.EnumDescription(_LoadResult), SharedSettings.GetSettingsFilename()))
        Console.ResetColor()
        ExitMethod("failed to SharedSettings.LoadProfile")
        Return ExitCodesEnum.SharedSettingsLoadFailed
      End If

      With SharedSettings.FileLocations
        Console.WriteLine(My.Resources.DatabaseResources.SqlLocationValueText, .SqlConnectionSettings.ServerNameInstance)
        Console.WriteLine(My.Resources.GeneralResources.ValidatingDataLocationColonText, .Data)
        ' The directory validation result is printed but not acted on.
        Dim _ValidateResult = .ValidateDirectories(True)
        Console.WriteLine(My.Resources.DatabaseResources.ValidationResultValueText, EnumFunctions.EnumDescription(_ValidateResult))
      End With

      ' When the profile cannot be loaded, the default settings are saved so a settings file
      ' exists from then on.
      If Not _RESSettings.LoadProfile(_ProfileName, CmdLineSilent) Then
        _RESSettings.SaveProfile()
      End If

      Console.WriteLine(My.Resources.DatabaseResources.LoadedSharedSettingsFromColonText, SharedSettings.GetSettingsFilename())
      Console.WriteLine(My.Resources.DatabaseResources.LoadedResSettingsFromColonText, _RESSettings.GetSettingsFilename())

    End If

    ' From here on, RemoteEditServerSettings is the instance the engine and RunRESConfigTool read.
    RemoteEditServerSettings = _RESSettings
    LoggingBasePath = SharedSettings.FileLocations.GetLogPath(MyriadDatabaseCore6.SharedSettings.FileLocationsClass.LogPathTypeEnum.RemoteEditServer)

    Dim _SqlConnectionSettings = SharedSettings.FileLocations.SqlConnectionSettings

    Console.WriteLine(My.Resources.DatabaseResources.TestingConnectionToDatabaseServerEllipsisText)

    ' For localdb connections a first test is run with 5 instead of 10, and its result is ignored.
    ' The test below alone decides success.
    If _SqlConnectionSettings.ConnectionString.IndexOf("localdb", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
      Await _SqlConnectionSettings.TestServerConnectionAsync(5, True)
    End If

    If Not Await _SqlConnectionSettings.TestServerConnectionAsync(10, CmdLineSilent) Then
      ExitMethod2(, "failed to Test connection to the database server")
      Return ExitCodesEnum.SharedSettingsLoadFailed
    End If

    ' The database is chosen in this order: /Database if it exists, else the settings name if it
    ' exists, else the only playout database on the server. A /Database name that does not exist
    ' goes straight to auto-detection without trying the settings name.
    Dim _DatabaseName As String = ""
    Dim _ArgDatabaseName = GetArgStringSection(Environment.GetCommandLineArgs(), "/Database")

    If _ArgDatabaseName > "" Then
      If Await Databases.CheckDatabaseExistsAsync(_SqlConnectionSettings.ConnectionString, _ArgDatabaseName, True) Then
        _DatabaseName = _ArgDatabaseName
        RemoteEditServerSettings.SingleDatabaseName = _DatabaseName
      End If
    ElseIf RemoteEditServerSettings.SingleDatabaseName > "" Then
      Console.WriteLine(String.Format(My.Resources.DatabaseResources.CheckingDatabaseInSettingsExistsEllipsisText, RemoteEditServerSettings.SingleDatabaseName))
      If Await Databases.CheckDatabaseExistsAsync(_SqlConnectionSettings.ConnectionString, RemoteEditServerSettings.SingleDatabaseName, True) Then
        _DatabaseName = RemoteEditServerSettings.SingleDatabaseName
      End If
    End If

    If _DatabaseName = "" Then

      Dim _Descriptions = Await Databases.ReadAllDatabaseDescriptionsAsync(_SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.MyriadPlayout6, Nothing, 2, True)

      ' Nothing, or any count other than one, ends startup. For example, two playout databases and
      ' no configured name gives NoDatabaseSelected.
      If _Descriptions Is Nothing OrElse _Descriptions.Count <> 1 Then
        Console.WriteLine(My.Resources.DatabaseResources.NoDatabaseSpecifiedCouldNotDetermineCorrectDatabaseText)
        ExitMethod2(, "Could not determine Database")
        Return ExitCodesEnum.NoDatabaseSelected
      End If

      _DatabaseName = _Descriptions.FirstOrDefault().DBName
      RemoteEditServerSettings.SingleDatabaseName = _DatabaseName
      ' Only the auto-detected name is saved. A /Database choice changes the settings in memory
      ' only.
      RemoteEditServerSettings.SaveProfile()

    End If

    Return ExitCodesEnum.Ok

  End Function

  ''' <summary>
  ''' Tears down in order: settings, task manager, engine, tunnel, temp files, then the WPF
  ''' Shutdown. It can be called from Ctrl+C, the console handler, the Exit event and failed
  ''' startup. ExitInProgress makes every call after the first return immediately.
  ''' </summary>
  Friend Async Function ShutdownApplicationAsync(exitCode As ExitCodesEnum, remoteShutdownRequest As Boolean) As Task

    EnterMethod2()

    Try
      If remoteShutdownRequest Then
        RemoteEditEngine.Current?.SharedLogging?.Add(AppLogItemStruct.SourceTypeEnum.Application, "RemoteShutdownRequest", "")
      End If
    Catch ex As Exception

    End Try

    ' A later caller returns at once, even while the first shutdown is still running.
    If ExitInProgress Then
      ExitMethod2(, "Exit already in progress")
      Return
    End If

    ' Setting this before the tunnel is stopped keeps the Exited handler from restarting it.
    ExitInProgress = True

    Try
      My.Settings.Save()
    Catch ex As Exception

    End Try

    Try
      Console.Write(My.Resources.TaskResources.ShuttingDownTaskmanagerEllipsisText)
      RemoteEditEngine.Current?.TaskManager?.Shutdown()
      Console.WriteLine(My.Resources.GeneralResources.CompletedText)
    Catch ex As Exception
      AppendException2(ex)
    End Try

    If RemoteEditEngine.Current IsNot Nothing Then
      Console.Write(My.Resources.RESStringResources.ShuttingDownRemoteeditengineEllipsisText)
      Await RemoteEditEngine.Current.ShutdownAsync()
      Console.WriteLine(My.Resources.GeneralResources.CompletedText)
    End If

    If _AnywhereTaProcess IsNot Nothing Then
      Console.Write(My.Resources.GeneralResources.SendingCloseToAnywhereTunnelProcessEllipsisText)
      ' Asks over HTTP first, then tries CloseMainWindow and waits up to 5000 ms. The process
      ' object is disposed whether or not these steps succeed.
      RequestTunnelApplicationShutdown()
      Try
        Try
          _AnywhereTaProcess.CloseMainWindow()
          _AnywhereTaProcess.WaitForExit(5000)
          Console.WriteLine(My.Resources.GeneralResources.CompletedText)
        Catch ex As Exception
          Console.WriteLine(My.Resources.GeneralResources.FailedColonText, ex.Message)
        End Try
      Finally
        _AnywhereTaProcess.Dispose()
        _AnywhereTaProcess = Nothing
      End Try
    End If

    ' TimeSpan.Zero skips the age test, so every tracked file is deleted.
    ClearTempFiles(TimeSpan.Zero)

    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "", My.Resources.GeneralResources.ClosedFinalTidyupCompleteText)

    Try
      ' Runs Shutdown on the dispatcher thread. The Exit event it raises finds ExitInProgress
      ' already True and does nothing more.
      DispatchService.Invoke(Sub() My.Application.Shutdown(exitCode))
    Catch ex As Exception

    End Try

    ExitMethod2()
    ' Flushes the logs last so the final entries above are written.
    FlushAsyncLogs()

  End Function

  ''' <summary>
  ''' Covers exits that did not go through ShutdownApplicationAsync, such as Shutdown(code) after a
  ''' failed startup step. The exit code is cast back to ExitCodesEnum. The AlreadyRunning code is
  ''' skipped.
  ''' </summary>
  Private Async Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit

    If e.ApplicationExitCode <> ExitCodesEnum.AlreadyRunning AndAlso Not ExitInProgress Then
      Await ShutdownApplicationAsync(CType(e.ApplicationExitCode, ExitCodesEnum), False)
    End If

  End Sub

  ''' <summary>
  ''' Setting Cancel keeps the process alive so shutdown can run. The pending flag is set at once so
  ''' the tunnel is not restarted meanwhile.
  ''' </summary>
  Private Sub CancelKeyPressHandler(sender As Object, e As ConsoleCancelEventArgs)

    e.Cancel = True
    _ExitIsPending = True

    Try
      ' Ctrl+C arrives on a separate thread, so shutdown is marshalled to the dispatcher. Because
      ' the lambda is an Async Sub, Invoke returns before shutdown finishes.
      DispatchService.Invoke(Async Sub()
                               Await ShutdownApplicationAsync(ExitCodesEnum.Ok, False)
                             End Sub)
    Catch ex As Exception

    End Try

  End Sub

#End Region

#Region "Resource Temp Files"

  ''' <summary>
  ''' Holds only a UTC date. MinValue means no cleanup has run yet in this process.
  ''' </summary>
  Private _LastDebugCleanupDateUtc As Date

  ''' <summary>
  ''' Walks the list backwards so RemoveAt does not shift entries not yet visited. With a one-hour
  ''' maxAge, a file last written 30 minutes ago is kept and one written 90 minutes ago is deleted.
  ''' Missing files are just dropped from the list. If a delete throws, the entry stays for the next
  ''' call.
  ''' </summary>
  Public Sub ClearTempFiles(maxAge As TimeSpan)

    EnterMethod()

    SyncLock TempConversionFiles
      For _Index = TempConversionFiles.Count - 1 To 0 Step -1

        Dim _File = TempConversionFiles(_Index)

        If My.Computer.FileSystem.FileExists(_File) Then

          Try
            If maxAge > TimeSpan.Zero Then
              With New FileInfo(_File)
                If .LastWriteTime + maxAge >= Now Then
                  Continue For
                End If
              End With
            End If

            AppendDebug(String.Format("Deleting temporary conversion file {0}", _File))
            DFSDelete(_File)
            TempConversionFiles.RemoveAt(_Index)
          Catch ex As Exception

          End Try

        Else

          TempConversionFiles.RemoveAt(_Index)

        End If

      Next
    End SyncLock
    ExitMethod()

  End Sub

#End Region

  ''' <summary>
  ''' Builds a new AssemblyInfo on every access. It is the source of the product name and version
  ''' shown on the console.
  ''' </summary>
  Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
    <System.Diagnostics.DebuggerHidden()>
    Get
      Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo([Assembly].GetExecutingAssembly())
    End Get
  End Property

  ''' <summary>
  ''' Nothing until StartApplicationAsync assigns it, either from Azure or from the local profile.
  ''' </summary>
  Public Property SharedSettings As SharedSettings

#Region "Check for License and Certificate"

  ''' <summary>
  ''' Searches LocalMachine My by friendly name, then My by subject name, then Root by friendly
  ''' name, then Root by subject name, then CurrentUser My by subject name. Only a found certificate
  ''' that has not expired returns True directly. A missing or expired one leads to
  ''' RunRESConfigTool.
  ''' </summary>
  Private Function ValidateCertificate() As Boolean

    EnterMethod2()
    Console.WriteLine(My.Resources.GeneralResources.ValidatingCertificateEllipsisText)

    Try

      Dim _Cert As System.Security.Cryptography.X509Certificates.X509Certificate2
      Append("Checking LocalMachine by friendly name")
      _Cert = RESX509Certificate.FindByFriendlyName(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine, MyriadRemoteShared.RESX509Identity6)

      If _Cert Is Nothing Then
        Append("Checking LocalMachine by subject name")
        _Cert = RESX509Certificate.FindBySubjectName(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine, MyriadRemoteShared.RESX509Identity6)
      End If

      If _Cert Is Nothing Then
        Append("Checking LocalMachine root by friendly name")
        _Cert = RESX509Certificate.FindByFriendlyName(System.Security.Cryptography.X509Certificates.StoreName.Root, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine, MyriadRemoteShared.RESX509Identity6)
      End If

      If _Cert Is Nothing Then
        Append("Checking LocalMachine root by subject name")
        _Cert = RESX509Certificate.FindBySubjectName(System.Security.Cryptography.X509Certificates.StoreName.Root, System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine, MyriadRemoteShared.RESX509Identity6)
      End If

      If _Cert Is Nothing Then
        Append("Checking Current User by subject name")
        _Cert = RESX509Certificate.FindBySubjectName(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser, MyriadRemoteShared.RESX509Identity6)
      End If

      If Not _Cert Is Nothing Then
        If _Cert.NotAfter > Now Then
          Return True

        End If
      End If

      If RunRESConfigTool() Then
        Return True
      Else
        Return False
      End If

    Catch _Ex As Exception
      Console.WriteLine(ReportError(My.Resources.GeneralResources.ValidatingResCertificatesText, _Ex, True))
      AppendException2(_Ex)
      Return False
    Finally
      ExitMethod2()
    End Try

  End Function

  ''' <summary>
  ''' Runs the configuration tool found beside the executable, elevated, and waits for it to finish.
  ''' It returns True only for exit code 0. A missing tool returns False without starting anything.
  ''' </summary>
  Friend Function RunRESConfigTool() As Boolean

    EnterMethod2()
    Console.WriteLine(My.Resources.GeneralResources.RunningResConfigurationToolToGenerateCertificatesOpenPortsEllipsisText)


    Dim _ResConfigApplicationLocation = System.IO.Path.Combine(Path.GetDirectoryName([Assembly].GetExecutingAssembly.Location), MyriadRemoteShared.RESConfigAppName)

    If Not My.Computer.FileSystem.FileExists(_ResConfigApplicationLocation) Then
      Console.WriteLine(My.Resources.GeneralResources.CouldNotFindResConfigToolIn0Text, _ResConfigApplicationLocation)
      Append(String.Format("RES configuration utility not found at {0}", _ResConfigApplicationLocation))
      ExitMethod2()
      Return False
    End If

    Using _Process As New Process

      With _Process.StartInfo
        .FileName = _ResConfigApplicationLocation
        ' The runas verb requests elevation. If the user declines, Start throws and the Catch
        ' below returns False.
        .Verb = "runas"  'Elevated
        .Arguments = ""
        ' Chooses the port the same way as the tunnel config, so the tool opens the port the
        ' tunnel forwards to. /usehttp matches the disableHTTPS rule there.
        Dim _WebControlPort As Integer = RemoteEditServerSettings.WebControlPort
        If RemoteEditEngine.ForceHttpModePort > 0 Then
          _WebControlPort = RemoteEditEngine.ForceHttpModePort
        End If
        .Arguments = AddStringSection2(.Arguments, "/addwebcontrolport", _WebControlPort.ToString, "=", False, " ")
        If AzureStorage.IsConnected OrElse RemoteEditEngine.ForceHttpModePort > 0 Then
          .Arguments &= " /usehttp"
        End If
        If My.Application.RemoteEditServerSettings.OpenTestWebControlPort Then
          Dim _TestWebControlPort As Integer = My.Application.RemoteEditServerSettings.TestWebControlPort
          .Arguments = AddStringSection2(.Arguments, "/addtestwebcontrolport", _TestWebControlPort.ToString, "=", False, " ")
        End If
        .Arguments &= " /silent"
        Append(String.Format("Running RESConfig '{0}' '{1}'", _ResConfigApplicationLocation, .Arguments))
        Console.WriteLine(My.Resources.GeneralResources.Running01Text, _ResConfigApplicationLocation, .Arguments)
      End With
      Try
        _Process.Start()
        ' Blocks with no timeout until the tool exits.
        _Process.WaitForExit()

        Console.WriteLine(My.Resources.GeneralResources.ResconfigResultCodeColon0Text, _Process.ExitCode)
        ExitMethod2(, String.Format("ExitCode: {0}", _Process.ExitCode))
        Return _Process.ExitCode = 0
      Catch ex As Exception
        Dim _ErrMsg = ReportError(My.Resources.RemoteResources.LaunchingRESConfigDidNotAllowToolToRunErrorText, ex, True)
        Console.WriteLine(_ErrMsg)
        ExitMethod2(, _ErrMsg)
        Return False
      End Try

    End Using


  End Function

#End Region

#Region "Unhandled Exceptions"
  ''' <summary>
  ''' Only exceptions of type Exception are logged. Any other thrown object is ignored.
  ''' </summary>
  Private Sub AppDomainUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
    Dim _ex As Exception = TryCast(e.ExceptionObject, Exception)
    If _ex IsNot Nothing Then
      AppendException(DebugMode, _ex)
    End If
  End Sub

#End Region

#Region "Exit Codes"

  ''' <summary>
  ''' Application_Exit casts the WPF exit code back to this enum, and it checks AlreadyRunning to
  ''' skip shutdown work.
  ''' </summary>
  Public Enum ExitCodesEnum As Integer
    Ok = 0
    NoProfileSelected = 1
    PlayoutSettingsLoadFailed = 11
    SharedSettingsLoadFailed = 13
    LoadMediaEngineFailed = 21
    NoDatabasesFound = 51
    NoDatabaseSelected = 52
    DatabaseOpenFailed = 59
    LocationFailed = 81
    LoginFailed = 91
    NotEnoughDiskSpace = 95
    AlreadyRunning = 99
    NoCertificate = 100
  End Enum

#End Region

End Class
