' Runs the start-up sequence of the playout engine as one asynchronous method on the application
' class, and reports Completed or the reason it stopped as an ExitCodesEnum. The stages run in a
' fixed order. First it settles the licensed features and picks a profile. It then loads shared
' and playout settings, from Azure storage on an Azure station and from profile files otherwise,
' and stops if an engine already answers on the same endpoint. Next it tests SQL Server, creates
' the media engine, optionally opens the user directory database, chooses and opens the Myriad
' database and registers a location. Last it builds the command processor, hardware manager,
' favourites, SmartInfo and web service host. Stages store their results in application properties
' such as SharedSettings, PlayoutSettings, DirectoryDatabase and MyriadDatabase, which later
' stages read, while command-line switches read from Environment.CommandLine override license,
' profile, engine and database choices along the way.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Reflection
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.BroadcastDateExtensions
Imports GaldeLio.Common6.PlayoutMasterClock
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.DirectoryDatabase
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6d.Commands
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.Licensing6

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback, INotifyPropertyChanged

    ''' <summary>
    ''' Returns Completed only when every stage below succeeds; any other ExitCodesEnum says why
    ''' startup stopped. softwareType is used only to construct the PlayoutSettings object, while
    ''' the QAE and App software types used for remembered last-run state are fixed in the code.
    ''' </summary>
    Private Async Function StartEngineAsync(ByVal softwareType As LocationInfo.SoftwareTypeEnum) As Task(Of ExitCodesEnum)
        ' DebugThis ties every ___BRDebug call in this method to the Development6 debug mode, and
        ' this EnterMethod2 is matched by an ExitMethod2 with a short reason before every return
        ' except the one for an already-running engine.
        Const DebugThis As DebugMode = DebugMode.Development6
        ___BRDebug.EnterMethod2(DebugThis, "")

        ' A connected Azure station is granted the Full license type outright, so the license
        ' manager, the license-switch overrides and the log-feature check below are all skipped
        ' for it.
        If AzureMethods.AzureStorage.IsConnected Then
            AllowedFeatures.LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Full
        Else
            With AllowedFeatures
                ' The /LicenseFree switch, matched case-insensitively anywhere in the command
                ' line, turns off security, on-air control, log features and the segue editor and
                ' allows zero QAE instances, without contacting the license manager.
                If Environment.CommandLine.IndexOf("/LicenseFree", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .LicenseFreeMode = True
                    .Security = False
                    .OnAirControl = False
                    .LogPlayout = False
                    .LogEnabled = False
                    .SegueEditor = False
                    .MaximumNumberQae = 0
                    Metrics.SetRaygunUserId($"{My.Computer.Name}:LicenseFree")
                Else
                    ' The license manager gets the stored option for suppressing the
                    ' support-expired warning and a callback for feature requests;
                    ' GetValidLicenseAsync then decides whether this product may run at all, and a
                    ' false result ends startup as Unlicensed.
                    SetMainSplashAction(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CheckingLicenseEllipsisText)
                    Dim lm As Licensing6.LicenseManager = New Licensing6.LicenseManager(LIDETAILS, "MyriadPlayout5", True, True) With {.RequestFeaturesDelegate = AddressOf RequestFeaturesCodeFeaturesHandler,
                    .SuppressSupportExpiredWarningUntilUtc = PlayoutSettingsCore.SuppressSupportExpiredWarningUntilUtc}

                    Dim isValid As Boolean = Await lm.GetValidLicenseAsync(LICENSE_PRODUCTID, My.Application.Info.AssemblyName, False, CmdLineSilent)

                    If Not isValid Then
                        ___BRDebug.ExitMethod2(DebugThis, "Unlicensed")
                        Return ExitCodesEnum.Unlicensed
                    End If
                    ' The license outcome is printed in green: an evaluation license shows its
                    ' remaining-days description plus a hint on installing a full license, any
                    ' other shows the licensee name.
                    Console.ForegroundColor = ConsoleColor.Green

                    If lm.IsEvaluationLicense Then
                        Console.WriteLine(String.Format(Localisation.My.Resources.GeneralResources.LicenseColon0Text, lm.EvaluationDaysDescription))
                        Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.UseMyriadSettingsApplicationOrFullMyriadPlayoutApplicationToInstallValidLicenseText)
                    Else
                        Console.WriteLine(String.Format(Localisation.My.Resources.GeneralResources.LicensedToColon0Text, lm.LicenseName))
                    End If
                    Console.ResetColor()

                    ' Features are derived only when the license carries a non-empty features
                    ' code; with an empty code the license type and feature flags are left as they
                    ' were before this method. The code is a comma-separated string whose first
                    ' character selects the license type.
                    If lm.FeaturesCode > "" Then
                        ' The ",AP" token counts only after the first character: for
                        ' "F,AP,qcount=3" IndexOf returns 1 and AutoPlayer is turned on, while a
                        ' code starting with ",AP" returns 0 and leaves it off.
                        .AutoPlayer = lm.FeaturesCode.IndexOf(",AP", StringComparison.InvariantCultureIgnoreCase) > 0

                        ' One QAE instance is the default for every license type here; only the
                        ' Full case below can replace it with a qcount value.
                        .MaximumNumberQae = 1
                        ' F gives Full, A Admin and L Lite; S is a schedule-only license that
                        ' shows a message box and stops with Unlicensed; any other first letter
                        ' becomes the Unlicensed type but startup carries on.
                        Select Case Left(lm.FeaturesCode, 1)
                            Case "F"
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Full
                            Case "A"
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Admin
                            Case "L"
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Lite
                            Case "S"
                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CurrentLicenseOnlyEnablesMyriadScheduleToUseMyriadPlayoutAppNeedNewLicenseText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)

                                ___BRDebug.ExitMethod2(DebugThis, "Schedule only license")
                                Return ExitCodesEnum.Unlicensed

                            Case Else
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Unlicensed
                        End Select

                        ' /AdminLicense and /ScheduleLicense both cap the type at Admin and
                        ' /LiteLicense caps it at Lite. The comparisons use the enum's numeric
                        ' order, so a switch can only lower a type whose value is above the cap,
                        ' never raise a lower one.
                        If Environment.CommandLine.IndexOf("/AdminLicense", StringComparison.InvariantCultureIgnoreCase) >= 0 OrElse
                            Environment.CommandLine.IndexOf("/ScheduleLicense", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                            If .LicenseType > AllowedFeaturesClass.LicenseTypeEnum.Admin Then
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Admin
                            End If
                        End If
                        If Environment.CommandLine.IndexOf("/LiteLicense", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                            If .LicenseType > AllowedFeaturesClass.LicenseTypeEnum.Lite Then
                                .LicenseType = AllowedFeaturesClass.LicenseTypeEnum.Lite
                            End If
                        End If

                        Select Case .LicenseType
                            Case AllowedFeaturesClass.LicenseTypeEnum.Full
                                ' For a Full license each comma-separated part is scanned for
                                ' qcount= and scount=; with "F,AP,qcount=3,scount=2" the QAE limit
                                ' becomes 3 and the split limit 2. Integer.TryParse writes 0 to
                                ' its target when the text isn't a number, so "qcount=x" sets the
                                ' QAE limit to 0.
                                For Each part As String In lm.FeaturesCode.Split(CChar(","))
                                    If part.StartsWith("qcount=", StringComparison.InvariantCultureIgnoreCase) Then
                                        Dim s As String = part.Substring(7)
                                        Integer.TryParse(s, .MaximumNumberQae)
                                    ElseIf part.StartsWith("scount=", StringComparison.InvariantCultureIgnoreCase) Then
                                        Dim s As String = part.Substring(7)
                                        Integer.TryParse(s, .MaximumNumberSplits)
                                    End If
                                Next
                            ' Admin keeps logs but loses log playout and on-air control; Lite
                            ' loses log features and the segue editor but keeps on-air control;
                            ' any other type loses logs, log playout, on-air control and the segue
                            ' editor and gets SmartInfo.
                            Case AllowedFeaturesClass.LicenseTypeEnum.Admin
                                .LogPlayout = False
                                .OnAirControl = False
                            Case AllowedFeaturesClass.LicenseTypeEnum.Lite
                                .LogEnabled = False
                                .LogPlayout = False
                                .SegueEditor = False
                                .OnAirControl = True
                            Case Else
                                .LogEnabled = False
                                .LogPlayout = False
                                .OnAirControl = False
                                .SegueEditor = False
                                .SmartInfo = True
                        End Select
                    End If
                    ' The manager is kept on the application, and the Raygun user id combines the
                    ' machine name with either an evaluation marker or the license's PSQUID and
                    ' licensee name.
                    _LicenseManager = lm
                    If lm.IsEvaluationLicense Then
                        Metrics.SetRaygunUserId($"{My.Computer.Name}:IsEvaluationLicense")
                    Else
                        Metrics.SetRaygunUserId($"{My.Computer.Name}:{lm.PSQUID}:{lm.LicenseName}")
                    End If
                End If

                ' These switch checks run on both the license-free and the licensed path after the
                ' license has been applied, so /LiteLicense and /AdminLicense restrict features
                ' even when the license granted more or the features code was empty.
                If Environment.CommandLine.IndexOf("/LiteLicense", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .LogEnabled = False
                    .LogPlayout = False
                    .SegueEditor = False
                    .OnAirControl = True
                End If
                If Environment.CommandLine.IndexOf("/AdminLicense", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .LogPlayout = False
                    .OnAirControl = False
                End If

                ' Every route above that clears LogEnabled (license-free mode, the Lite type, the
                ' catch-all license type and the /LiteLicense switch) ends startup here with
                ' Unlicensed after a red console message.
                If Not .LogEnabled Then
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.YourLicenseDoesNotIncludeAccessToLogFeaturesForDaemonText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Console.ResetColor()

                    ___BRDebug.ExitMethod2(DebugThis, "Log features not enabled")
                    Return ExitCodesEnum.Unlicensed
                End If
            End With
        End If

        SetMainSplashAction(Localisation.My.Resources.GeneralResources.SelectingProfileEllipsisText)

        ' The profile comes from a /Profile= switch, but a profile recorded as last used by the
        ' playout app replaces it when the QAE was running at last shutdown; with neither,
        ' Profile1 is used.
        Dim profName As String = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        ' Silent mode suppresses application message boxes from here on.
        If CmdLineSilent Then
            SuppressApplicationMessageBoxes = True
        End If

        Dim lpn = PlayoutSettingsCore.GetLastProfile(LocationInfo.SoftwareTypeEnum.MyriadPlayoutApp)
        ' And evaluates both sides. The QAE flag read here is the one cleared below when settings
        ' can't be loaded, which stops a failing profile being forced again on the next start.
        If PlayoutSettingsCore.GetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.MyriadPlayoutQae) And lpn > "" Then
            profName = lpn
        End If

        If profName = "" Then
            profName = "Profile1"
        End If

        ProfileName = profName
        ' ProfileName and ProfileDescription are set before anything is loaded, because the shared
        ' and playout settings loads below read ProfileName rather than profName.
        ProfileDescription = Profiles.ReadProfile(profName)

        ' The per-profile local files folder must exist before settings are loaded; if it can't be
        ' created startup returns the numeric code 1.
        If Not CreateDirectory(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profName, MediaEngCoreShared.MyriadVersionEnum.Myriad6), CmdLineSilent) Then
            ___BRDebug.ExitMethod2(DebugThis, "Couldn't create Profile folder")
            Return 1
        End If

        SetMainSplashAction(MyriadDatabaseCore6.My.Resources.DatabaseResources.LoadingSharedSettingsEllipsisText)

        ' The last-QAE-running flag is captured once, before any failure path below can clear it,
        ' and is used again to pick the previous database and to add a directory event.
        Dim isLocalQaeStartup As Boolean = PlayoutSettingsCore.GetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.MyriadPlayoutQae)

        Dim loadedSharedSettings As SharedSettings = Nothing
        Dim ps As PlayoutSettings = Nothing

        ' On an Azure station the playout settings are built in memory from the Azure station
        ' settings instead of the profile file, and because ps is then set the file load further
        ' down is skipped. If Azure has no shared settings, loadedSharedSettings stays Nothing and
        ' they still come from the profile file.
        If _IsAzureStation AndAlso AzureMethods.AzureStorage.CurrentSettings IsNot Nothing Then
            Dim azureSettings = AzureMethods.AzureStorage.CurrentSettings
            Console.ResetColor()
            Console.Title = $"{Info.ProductName} v{Info.Version} - '{AzureMethods.AzureStorage.StationName}'"

            If azureSettings.SharedSettings IsNot Nothing Then
                azureSettings.SharedSettings.ProfileName = profName
            End If

            loadedSharedSettings = azureSettings.SharedSettings
            azureSettings = Nothing

            Try
                ps = New PlayoutSettings(softwareType)
                With ps
                    .ProfileName = profName
                    .MultiStationEnabled = False
                    ' The database is opened by name and the station by the Azure station id as
                    ' soon as the engine starts.
                    With .Startup
                        .AutoOpenDatabase = True
                        ' Settings contain database name rather then GUID
                        .InitialDatabase = AzureMethods.AzureStorage.CurrentSettings.DatabasesLocationSettings.databaseName
                        .AutoOpenStation = PlayoutSettingsCore.OpenOnStartupEnum.StationId
                        .InitialStationId = AzureMethods.AzureStorage.StationId
                        Console.WriteLine("Database      : {0}", .InitialDatabase)
                        Console.WriteLine("Station ID    : {0}", .InitialStationId)
                    End With
                    With .OnAirControl
                        ' Not applied to a zero enum value gives -1, with every bit set, so
                        ' control mode and lock level both get all their bits on.
                        .ControlMode = Not CType(0, OnAirControl.ControlModeEnum)
                        .TakeAtLogStart = True

                        .LockLevel = Not CType(0, OnAirControl.LockLevelEnum)
                    End With

                    ' The Azure path enables the HTTP service host, disables the TCP command
                    ' listener and requires both OpenAPI keys, taking each key from the first
                    ' entry of the Azure read and write key lists.
                    With .Connections
                        .ServiceHostHttpEnabled = True
                        .CmdProcessorTcpListenerEnabled = False
                        .RequireOpenApiReadKey = True
                        .OpenApiReadKey = AzureMethods.AzureStorage.CurrentSettings.PlayoutAPIKeys?.OpenApi?.ReadKeys?.FirstOrDefault().Value
                        .RequireOpenApiWriteKey = True
                        .OpenApiWriteKey = AzureMethods.AzureStorage.CurrentSettings.PlayoutAPIKeys?.OpenApi?.WriteKeys?.FirstOrDefault().Value
                    End With

                    ' A forced QAE mode from the Azure playout settings is copied over, and only
                    ' modes other than None and NotSet are announced on the console.
                    If AzurePlayoutSettings IsNot Nothing Then
                        .Qae.ForceQaeMode = AzurePlayoutSettings.ForceQaeMode
                        Select Case .Qae.ForceQaeMode
                            Case QaeModeEnum.None, QaeModeEnum.NotSet

                            Case Else
                                Console.WriteLine($"Forcing QAE to always use {.Qae.ForceQaeMode} mode")
                        End Select
                    End If

                End With

                Console.WriteLine()
            Catch ex As Global.Azure.RequestFailedException
                Console.WriteLine(___BRDebug.ReportError(Nothing, "reading the settings from Azure", ex, CmdLineSilent, True))
                ___BRDebug.ExitMethod2(DebugThis, "Station not found in storage")
                Return ExitCodesEnum.FailedToLoadDatabase
            Catch ex As Exception
                Console.WriteLine(___BRDebug.ReportError(Nothing, "reading the settings from Azure", ex, CmdLineSilent, True))
                ___BRDebug.ExitMethod2(DebugThis, "Station not found in storage")
                Return ExitCodesEnum.FailedToLoadDatabase
            End Try
        End If

        ' Shared settings are loaded from the profile when Azure didn't supply them. Because Or
        ' evaluates both sides, a /setupwizard switch ends startup with SetupCancelled even after
        ' a successful load, just as a cancelled load does.
        If loadedSharedSettings Is Nothing Then

            loadedSharedSettings = New SharedSettings
            Dim lr = loadedSharedSettings.LoadProfile(ProfileName, False, If(CmdLineSilent, SharedSettings.LoadProfileReportingLevelFlags.None, SharedSettings.LoadProfileReportingLevelFlags.All))
            If lr = SharedSettings.LoadSettingsResultEnum.CancelBypassed Or Environment.CommandLine.IndexOf("/setupwizard", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                Console.WriteLine($"Failed to load shared settings: {lr} from {loadedSharedSettings.GetSettingsFilename()}")
                ___BRDebug.ExitMethod2(DebugThis, "Setup wizard cancelled")
                Return ExitCodesEnum.SetupCancelled
            Else
                ' Any other non-Loaded result clears the remembered QAE-running and on-air flags
                ' and returns FailedToLoadDatabase, so the next start won't force the same profile
                ' or previous database.
                If lr <> SharedSettings.LoadSettingsResultEnum.Loaded Then
                    PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.MyriadPlayoutQae, False)
                    PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.MyriadPlayoutQae, False)
                    ___BRDebug.ExitMethod2(DebugThis, "failed to SharedSettings.LoadProfile after user edit")
                    Return ExitCodesEnum.FailedToLoadDatabase
                Else
                    Console.WriteLine(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.LoadedSharedSettingsFromColonText, loadedSharedSettings.GetSettingsFilename()))
                End If
            End If
        End If

        ' SharedSettings is assigned only after a successful load from either source; later stages
        ' read its file locations and SQL connection settings.
        Me.SharedSettings = loadedSharedSettings

        ' Non-Azure stations load playout settings from the profile file; a failed load clears the
        ' same remembered flags and returns CouldntOpenSettings. A loaded file gets the same
        ' forced connection options as the Azure path but keeps its own key values.
        If ps Is Nothing Then

            SetMainSplashAction(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.LoadingPlayoutSettingsEllipsisText)

            ps = New PlayoutSettings(softwareType)
            If Not ps.LoadProfile(ProfileName, False) Then

                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.FailedToLoadPlayoutSettingsFromColon0Text, ps.GetSettingsFilename())
                Console.ResetColor()

                PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.MyriadPlayoutQae, False)
                PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.MyriadPlayoutQae, False)
                ___BRDebug.ExitMethod2(DebugThis, "couldn't load Playout Settings")
                Return ExitCodesEnum.CouldntOpenSettings
            Else
                Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.LoadedPlayoutSettingsFromColon0Text, ps.GetSettingsFilename())
                With ps.Connections
                    .ServiceHostHttpEnabled = True
                    .CmdProcessorTcpListenerEnabled = False
                    .RequireOpenApiReadKey = True
                    .RequireOpenApiWriteKey = True
                End With
            End If
        End If

        ' A GET to Application/GetVersion on the local engine endpoint, built from the engine
        ' reference and the web service port, detects another engine already serving it. Any
        ' successful status ends startup with EngineIsRunning, with a message box unless silent.
        Dim url = MyriadCore6.Connections.SharedFn.GetPlayoutEngineOpenApiEndpoint(ps.Connections.EngineReference, "127.0.0.1", Connections.WebServiceHost.ServicePort, False)
        url &= "Application/GetVersion"

        ' .Result waits synchronously for up to the 3-second timeout. A refused connection, a
        ' timeout or a non-success status all throw and are swallowed, so startup continues only
        ' when no engine replied successfully.
        Try
            Using httpClient As New HttpClient
                'We dont actually care what this Appliocation is running just look for any answer
                httpClient.Timeout = TimeSpan.FromSeconds(3)
                httpClient.GetAsync(url).Result.EnsureSuccessStatusCode()
                If Not CmdLineSilent Then
                    MessageBox.Show(MyriadDatabaseCore6.My.Resources.DatabaseResources.MyriadPlayoutEngineAlreadyRunningUsingThisEngineReferenceText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
                Return ExitCodesEnum.EngineIsRunning
            End Using
        Catch ex As Exception
            ' Catch timeout on running engine or Exceptions - get out of Scope to go ahead with defaults
        End Try


        ' PlayoutSettings is published on the application only after the running-engine check
        ' passes, and the profile is then recorded as the last one used by the playout app.
        Me.PlayoutSettings = ps

        PlayoutSettingsCore.SetLastProfile(LocationInfo.SoftwareTypeEnum.MyriadPlayoutApp, ProfileName)

        ' Script object types are cached from commands_types.txt in the shared data folder.
        ScriptingHelper2.CacheScriptObjectTypes(Path.Combine(_SharedSettings.FileLocations.Data, "commands_types.txt"))
        Dim sqlcs = _SharedSettings.FileLocations.SqlConnectionSettings

        SetMainSplashAction(MyriadDatabaseCore6.My.Resources.DatabaseResources.TestingConnectionToDatabaseServerEllipsisText)

        ' When the connection string mentions localdb an extra connection test runs first and its
        ' result is ignored; only the second test decides, failing with FailedToLoadDatabase.
        If sqlcs.ConnectionString.IndexOf("localdb", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Await sqlcs.TestServerConnectionAsync(5, True)
        End If
        If Not Await sqlcs.TestServerConnectionAsync(10, CmdLineSilent) Then
            ___BRDebug.ExitMethod2(DebugThis, "failed to Test connection to the database server")
            Return ExitCodesEnum.FailedToLoadDatabase
        End If
        sqlcs = Nothing

        ' The media engine type and remote host start from the playout settings. They can be
        ' replaced, in this order, by the Azure station secret and then by command-line switches.
        Dim loadProfileAppType = MediaEngineSettings.LoadProfileAppTypeEnum.PlayoutApp
        Dim engineType = Me.PlayoutSettings.MediaEngineConnection.MediaEngineType
        Dim hostAddress = Me.PlayoutSettings.MediaEngineConnection.RemoteEngineHostAddress

        ' A connected Azure station needs a MediaEngineSettings secret holding JSON with the
        ' engine type and remote address; a missing value, a failed read or JSON that can't be
        ' deserialised ends startup with StationNotFoundInStorage.
        If AzureMethods.AzureStorage.IsConnected Then
            Try
                Dim result = Await AzureMethods.AzureStorage.ReadStationSecretAsync("MediaEngineSettings")

                If result?.Result Is Nothing Then
                    If result?.FailOrExceptionMessage > "" Then
                        Console.WriteLine($"FAILED: No information was available in the StationSettings:MediaEngine Storage: {result.FailOrExceptionMessage}")
                    Else
                        Console.WriteLine("FAILED: No information was available in the StationSettings:MediaEngine Storage")
                    End If
                    ___BRDebug.ExitMethod2(DebugThis, "Station not found in storage")
                    Return ExitCodesEnum.StationNotFoundInStorage
                Else
                    Dim mes = JsonConvert.DeserializeObject(Of AzureMethods.AzureMediaEngineSettings)(result.Result)

                    engineType = mes.engineType
                    hostAddress = mes.remoteEngineAddress
                End If
            Catch ex As Exception
                Console.WriteLine($"FAILED: No information was available in the StationSettings:MediaEngine Storage {ex.ToString}")
                ___BRDebug.ExitMethod2(DebugThis, "Station not found in storage")
                Return ExitCodesEnum.StationNotFoundInStorage
            End Try
        End If

        ' /RemoteEngine selects the remote engine and /RemoteEngine=host also replaces the host
        ' address. /LocalEngine is tested afterwards, so with both switches the local engine wins,
        ' though the host from /RemoteEngine= stays in hostAddress.
        Dim ra = Environment.CommandLine.IndexOf("/remoteengine", StringComparison.InvariantCultureIgnoreCase) >= 0
        If ra Then
            Dim re = GetStringSection2(Environment.CommandLine, "/RemoteEngine", "=", False, " ", True)
            If re > "" Then
                hostAddress = re
            End If
            engineType = MediaEngine.PlayerTypeEnum.RemoteMyriadEngine
        End If

        If Environment.CommandLine.IndexOf("/localengine", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            engineType = MediaEngine.PlayerTypeEnum.LocalEngine
        End If

        ' The splash text appends ":host" only for a remote engine; a local engine shows just its
        ' description.
        SetMainSplashAction(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.LoadingMediaEngine01EllipsisText, EnumFunctions.EnumDescription(engineType), If(engineType = MediaEngine.PlayerTypeEnum.RemoteMyriadEngine, $":{hostAddress}", "")))

        ' The shared media engine must exist before the database stage, because the Myriad
        ' database below is created from its settings.
        If Not Await CreateSharedMediaEngineAsync(ProfileName, loadProfileAppType, engineType, hostAddress) Then
            ___BRDebug.ExitMethod2(DebugThis, "failed to load media engine")
            Return ExitCodesEnum.ErrorStartingApplication
        End If

        Dim di As ProductInfo
        ' With security enabled the user directory database is opened under product info built
        ' from the license. An evaluation license gives Evaluation and EVAL and a full license
        ' gives its licensee name and PSQUID. With no license manager, as on an Azure or
        ' license-free start, the values are blank.
        If AllowedFeatures.Security Then
            SetMainSplashAction(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.LoadingUserSecurityDatabaseEllipsisText)

            If LicenseManager IsNot Nothing Then
                If LicenseManager.IsEvaluationLicense Then
                    di = New ProductInfo("Evaluation", "EVAL", MYRIAD_DIRECTORY_APPNAME, LICENSE_PRODUCTID)
                Else
                    di = New ProductInfo(LicenseManager.LicenseName, LicenseManager.PSQUID, MYRIAD_DIRECTORY_APPNAME, LICENSE_PRODUCTID)
                End If
            Else
                di = New ProductInfo("", "", MYRIAD_DIRECTORY_APPNAME, LICENSE_PRODUCTID)
            End If
            ' The directory loads its profile settings and then gets connection settings from the
            ' shared SQL connection string; a custom directory database name replaces the default
            ' only when enabled and non-empty.
            Dim dirDatabase As New DirectoryDatabase(di)
            With dirDatabase
                .LoadProfile(_SharedSettings.ProfileName, True)
                .SqlConnectionSettings = New SqlConnectionSettings(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
            End With
            If _SharedSettings.FileLocations.UseCustomDirectoryName AndAlso _SharedSettings.FileLocations.CustomDirectoryName > "" Then
                dirDatabase.DatabaseName = _SharedSettings.FileLocations.CustomDirectoryName
            End If
            Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.UserDatabaseColonText, dirDatabase.DatabaseName)
            Try
                ' Both a false result and an exception from opening the directory end startup with
                ' FailedToOpenDirectory.
                If Not Await dirDatabase.OpenDefaultDatabaseAsync(True, CmdLineSilent) Then
                    ___BRDebug.ExitMethod2(DebugThis, "failed to open Directory Database")
                    Return ExitCodesEnum.FailedToOpenDirectory
                End If
            Catch ex As Exception
                ___BRDebug.ReportError(MyriadDatabaseCore6.My.Resources.DatabaseResources.OpeningTheDirectoryDatabaseErrorText, ex, CmdLineSilent)
                ___BRDebug.ExitMethod2(DebugThis, "failed to open Directory Database")
                Return ExitCodesEnum.FailedToOpenDirectory
            End Try
            ' Any code other than Completed from the security-area check is returned unchanged as
            ' this method's result.
            Dim mers = Await CheckDirectoryAppSecurityAreas(dirDatabase, CmdLineSilent)

            If mers <> ExitCodesEnum.Completed Then
                ___BRDebug.ExitMethod2(DebugThis, "checking the Directory Application and security information ")
                Return mers
            End If
            ' With no login-enabled contacts a default account is created from Azure; its message
            ' is shown in green on success or yellow on failure, and a Nothing result prints
            ' nothing.
            Dim nle = Await dirDatabase.ReadNumberLoginEnabledContactsAsync(True, CmdLineSilent)
            If nle = 0 Then
                Dim sr = Await CreateDefaultUserAccountFromAzureAsync(dirDatabase, CmdLineSilent)

                If sr IsNot Nothing Then
                    If sr.Result > "" Then
                        Console.ForegroundColor = ConsoleColor.Green
                        Console.WriteLine(sr.Result)
                    ElseIf sr.FailOrExceptionMessage > "" Then
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.WriteLine(sr.FailOrExceptionMessage)
                    End If
                    Console.ResetColor()
                End If
            End If

            ' DirectoryDatabase is assigned only when security is enabled, and the event below is
            ' added only for a start that follows a QAE run.
            Me.DirectoryDatabase = dirDatabase
            If isLocalQaeStartup Then
                Await dirDatabase.AddEventAsync(New EventItem(2004, 1, "", DirectoryEventStatusEnum.None))
            End If
        End If

        Dim fileLocs = _SharedSettings.FileLocations

        SetMainSplashAction(MyriadDatabaseCore6.My.Resources.DatabaseResources.CheckingForDatabaseEllipsisText)

        ' The database is chosen in priority order. The /Database= switch comes first, then the
        ' last database when the QAE was running, then the startup InitialDatabase when auto-open
        ' is set, and finally the single Myriad database on the server.
        Dim installedDatabase = _PlayoutSettings.LastDatabase
        Dim foundDatabase As String = ""
        Dim waitForReadyOrSlow As Boolean = True

        Dim useDatabase = GetStringSection2(Environment.CommandLine, "/Database", "=", False, " ", True)
        If useDatabase > "" Then
            SetMainSplashAction(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.CheckingCommandLineDatabaseExistsEllipsisText, useDatabase))
            ' With waitForReadyOrSlow set, the chosen name is accepted here without a check, and
            ' its existence is awaited in the loop below instead.
            If waitForReadyOrSlow Then
                foundDatabase = useDatabase
            Else
                If Await Databases.CheckDatabaseExistsAsync(fileLocs.SqlConnectionSettings.ConnectionString, useDatabase, CmdLineSilent) Then
                    foundDatabase = useDatabase
                Else
                    useDatabase = ""
                End If
            End If
        Else
            If isLocalQaeStartup And installedDatabase > "" Then
                SetMainSplashAction(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CheckingPreviousDatabase0ExistsEllipsisText, installedDatabase))
                If waitForReadyOrSlow Then
                    foundDatabase = installedDatabase
                Else
                    If Await Databases.CheckDatabaseExistsAsync(fileLocs.SqlConnectionSettings.ConnectionString, installedDatabase, CmdLineSilent) Then
                        foundDatabase = installedDatabase
                    Else
                        installedDatabase = ""
                        PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.MyriadPlayoutQae, False)
                        PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.MyriadPlayoutQae, False)
                    End If
                End If
            End If

            If foundDatabase = "" Then
                With _PlayoutSettings.Startup
                    If .AutoOpenDatabase And .InitialDatabase > "" Then
                        SetMainSplashAction(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CheckingStartupDatabaseValueExistsEllipsisText, .InitialDatabase))
                        If waitForReadyOrSlow Then
                            foundDatabase = .InitialDatabase
                        Else
                            If Await Databases.CheckDatabaseExistsAsync(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, .InitialDatabase, CmdLineSilent) Then
                                foundDatabase = .InitialDatabase
                            End If
                        End If
                    End If
                End With
            End If
        End If

        ' Startup waits with no time limit, rechecking every 5 seconds and showing the wait on the
        ' splash, until the chosen database exists. A database still being created or restored
        ' therefore delays startup rather than failing it.
        If waitForReadyOrSlow AndAlso foundDatabase > "" Then
            Dim checkInterval = TimeSpan.FromSeconds(5)
            Do While Not Await Databases.CheckDatabaseExistsAsync(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, foundDatabase, CmdLineSilent)
                SetMainSplashAction(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.WaitingSecondsToReCheckDatabase1ExistsEllipsisText, checkInterval.TotalSeconds, foundDatabase))
                Await Task.Delay(checkInterval)
            Loop
        End If

        ' With no name chosen an Azure station fails at once. Otherwise the server's Myriad
        ' databases are listed and used only when exactly one exists, so zero or two end with
        ' CouldNotDetermineDatabase and a message such as "found 2".
        If foundDatabase = "" Then
            If AzureMethods.AzureStorage.IsConnected Then
                Console.WriteLine("No database specified, could not determine correct database")
                ___BRDebug.ExitMethod2(DebugThis, "Could not determine Database")
                Return ExitCodesEnum.CouldNotDetermineDatabase
            End If
            Dim l = Databases.ReadAllDatabaseDescriptions(_SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.MyriadDatabase, 2, CmdLineSilent)
            If l Is Nothing OrElse l.Count <> 1 Then
                Console.WriteLine($"No database specified, could not determine correct database - found {l?.Count}")
                ___BRDebug.ExitMethod2(DebugThis, "Could not determine Database")
                Return ExitCodesEnum.CouldNotDetermineDatabase
            End If
            foundDatabase = l.First.DBName
        End If
        ' The chosen name is stored as LastDatabase before opening, so it is what the
        ' InitialDatabase back-fill below copies.
        _PlayoutSettings.LastDatabase = foundDatabase
        SetMainSplashAction(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ConnectingToDatabaseValueEllipsisText, foundDatabase))

        ' The Myriad database is built from the media engine settings, the file locations and the
        ' directory database. Opening waits for any schema upgrade to finish and logs delays to
        ' the console.
        Dim openParams As New OpenDatabaseParams(True, CmdLineSilent)
        MyriadDatabase = New MyriadDatabase(_MediaEngine.Settings, fileLocs, DirectoryDatabase)
        openParams.WaitForDatabaseUpgradeCompleted = True
        openParams.LogDelaysToConsole = True
        SetMainSplashAction(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.OpeningDatabaseValueEllipsisText, foundDatabase))
        If Not Await MyriadDatabase.OpenDatabaseAsync(foundDatabase, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, openParams) Then
            ___BRDebug.ExitMethod2(DebugThis, "Failed to Open the Myriad Database")
            Return ExitCodesEnum.FailedToOpenDatabase
        Else
            ' A database set for third-party playout stops startup with ErrorStartingApplication.
            ' When the database stores replication information, the directory setting is switched
            ' on to match and written only if it was off.
            If MyriadDatabase.DatabaseSettings.Media.DatabasePlayoutMode <> DatabasePlayoutModeEnum.MyriadPlayout Then
                Dim m = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DatabaseHasBeenConfiguredByMyriadScheduleToOnlyWorkWith3RdPartyPlayoutSystemsText
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(m)
                Console.ResetColor()
                ___BRDebug.ExitMethod2(DebugThis, "Database is not configured for Myriad Playout")
                Return ExitCodesEnum.ErrorStartingApplication
            ElseIf MyriadDatabase.DatabaseSettings.Remote.StoreReplicationInformation Then
                If Not DirectoryDatabase.DirectorySettings.StoreReplicationInformation Then
                    DirectoryDatabase.DirectorySettings.StoreReplicationInformation = True
                    DirectoryDatabase.WriteSettings(DirectoryDatabase.DirectorySettings)
                End If
            End If
            ' The housekeeping timer is started only on non-Azure stations.
            If Not AzureMethods.AzureStorage.IsConnected Then
                MyriadDatabase.StartHousekeepingTimer(False)
            End If
        End If

        Metrics.AddRaygunTag($"AudioFormat{MyriadDatabase.DatabaseSettings.Media.PrimaryAudioFormat.FormatType.ToString}")

        ' Identify this socket application as a database client for the myriad database.
        SetMainSplashAction(Localisation.My.Resources.GeneralResources.GettingRegisteringLocationIdEllipsisText)

        ' The location is registered with the effective machine name, software type, version,
        ' default location name and profile; a result of 0 means no id was allocated and ends
        ' startup with FailedToAllocateLocationId.
        Dim mn = AzureMethods.AzureStorage.GetEffectiveMachineName
        Dim locName = AzureMethods.AzureStorage.GetDefaultLocationName("Playout")

        Dim regResult = Await MyriadDatabase.RegisterLocationAsync(New RegisterLocationParams(mn, PlayoutSettings.SoftwareType, GetApplicationInformationalVersion(True), locName, ProfileName))

        If regResult.Result = 0 Then
            ___BRDebug.ExitMethod2(DebugThis, "Failed to Open the Myriad Database")
            Return ExitCodesEnum.FailedToAllocateLocationId
        End If
        ' The id goes into the shared settings and the database object before the location info is
        ' read back with it.
        SharedSettings.LocationId = regResult.Result
        MyriadDatabase.LocationId = SharedSettings.LocationId
        LocationInfo = Await MyriadDatabase.ReadLocationInfoAsync(SharedSettings.LocationId, CmdLineSilent)

        ' Only keys marked as required are written for this location; since both settings paths
        ' above set both requirements, each list gets one entry holding the configured key.
        Dim ak As New MyriadCore6.ApiKeyInformation
        If Me.PlayoutSettings.Connections.RequireOpenApiReadKey Then ak.OpenApi.ReadKeys.Add(New ApiKeyInformation.KeyInfo() With {.Value = Me.PlayoutSettings.Connections.OpenApiReadKey})
        If Me.PlayoutSettings.Connections.RequireOpenApiWriteKey Then ak.OpenApi.WriteKeys.Add(New ApiKeyInformation.KeyInfo() With {.Value = Me.PlayoutSettings.Connections.OpenApiWriteKey})

        Await MyriadDatabase.WriteApiKeysForLocationAsync(SharedSettings.LocationId, ak)

        ' Allow for azure configured name
        If AzureMethods.AzureStorage.StationName > "" AndAlso AzureMethods.AzureStorage.StationId = 0 AndAlso Not AzureMethods.AzureStorage.CurrentSettings.DatabasesLocationBypassed Then
            ' This block runs only for an Azure station that has a name, a station id of 0 and no
            ' bypassed database location. The database description is rewritten to the station
            ' name only when it differs, through a fresh connection.
            If AzureMethods.AzureStorage.StationName.Equals(MyriadDatabase.DatabaseDescription?.Description, StringComparison.InvariantCulture) Then
                ' Already set
            Else
                MyriadDatabase.DatabaseDescription.Description = AzureMethods.AzureStorage.StationName
                Using conn = Await MyriadDatabase.GetNewDbConnectionAsync(False)
                    Await Common6.DatabaseMethods.SetDatabaseDescriptionAsync(conn, DatabaseDescription.DatabaseTypeEnum.MyriadDatabase, 0, MyriadDatabase.DatabaseDescription.Description)
                End Using
            End If
            ' The directory settings are brought into line with Azure. The company name must equal
            ' the station name, blank passwords are refused, login by email address is allowed and
            ' primary emails must be unique. The settings are written once, and only if something
            ' changed.
            If DirectoryDatabase?.DirectorySettings IsNot Nothing Then
                Dim ds = DirectoryDatabase.DirectorySettings
                Dim wds As Boolean
                If Not AzureMethods.AzureStorage.StationName.Equals(ds.CompanyName, StringComparison.InvariantCulture) Then
                    ds.CompanyName = AzureMethods.AzureStorage.StationName
                    wds = True
                End If
                If (ds.AllowBlankPasswords Or
                            ds.AllowLoginViaEmailAddress = False Or
                            ds.PrimaryEmailAddressesMustBeUnique = False) Then
                    ds.AllowBlankPasswords = False
                    ds.AllowLoginViaEmailAddress = True
                    ds.PrimaryEmailAddressesMustBeUnique = True
                    wds = True
                End If

                If wds Then
                    DirectoryDatabase.WriteSettings(DirectoryDatabase.DirectorySettings)
                End If
            End If
        End If

        ' Local media caching needs the feature, an enabled cache in the file locations and no
        ' /DisableLocalCache switch. A failure while listing processes counts as not running, and
        ' a missing sync tool only shows a message rather than stopping startup.
        If AllowedFeatures.LocalMediaCache AndAlso fileLocs.IsLocalCacheEnabled Then
            If Environment.CommandLine.IndexOf("/DisableLocalCache", StringComparison.InvariantCultureIgnoreCase) < 0 Then
                Dim processRunning As Boolean = False
                Try
                    Dim lls = Process.GetProcessesByName("MyriadPlayoutLocalSync6")
                    If lls IsNot Nothing AndAlso lls.Length > 0 Then
                        processRunning = True
                    End If
                Catch ex As Exception

                End Try

                If Not processRunning Then
                    Dim localSync = Path.Combine(My.Application.Info.DirectoryPath, "MyriadPlayoutLocalSync6.exe")
                    If Not CheckFileExists(localSync) Then
                        MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.LocalSyncToolNotFoundInLocationBelowSoLocalMediaCachingNotAvailableText, vbCrLf, localSync), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Else
                        ' The sync tool is started minimised for the same profile, and a failure
                        ' to start it is reported without stopping startup.
                        Dim psi = New ProcessStartInfo(localSync, $"/minimised /Profile=""{_SharedSettings.ProfileName}""")
                        Try
                            Process.Start(psi).WaitForInputIdle() ' UI thread will block here until LocalSync has finished initialising
                        Catch ex As Exception
                            ___BRDebug.ReportError(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StartingLocalSyncApplicationText, ex, CmdLineSilent)
                        End Try
                    End If
                End If
            End If
        End If
        fileLocs = Nothing

        ' With a remote engine the current media configuration is applied once now and later
        ' changes arrive through the event handler. Pending play logs are then requested without
        ' awaiting that call, so startup carries on while it runs.
        If MediaEngine.PlayersType = MediaEngine.PlayerTypeEnum.RemoteMyriadEngine Then
            Await ProcessMediaConfigurationChangedAsync(MediaEngine.RemoteMediaEngineClient, EventArgs.Empty)

            AddHandler MediaEngine.RemoteMediaEngineClient.MediaPlayersConfigurationUpdatedEvent, AddressOf HandleMediaConfigurationChangedEventAsync
            SetMainSplashAction(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CheckingForPendingPlaylogsOnRemoteEngine0EllipsisText, hostAddress))
            MediaEngine.RemoteMediaEngineClient.RetrievePlayLogsAsync()
        End If
        With PlayoutSettings
            ' When no startup database is set, the one just chosen is copied in and the profile
            ' saved, so it becomes the configured startup database.
            If String.IsNullOrWhiteSpace(.Startup.InitialDatabase) Then
                .Startup.InitialDatabase = .LastDatabase
                .SaveProfile()
            End If
            With .Connections

                ___BRDebug.Append("Creating command handler", DebugThis, DebugIndent.None)

                SetMainSplashAction(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CreatingCommandHandlerEllipsisText)
                ' The command processor is created here and each listener starts only if its
                ' setting enables it; a TimeSpan of -1 ms is the framework's infinite timeout
                ' value.
                CommandProcessor = New Processor
                If .CmdProcessorTcpListenerEnabled Then
                    CommandProcessor.StartTcpListener(.CmdProcessorTcpListenerPort, TimeSpan.FromMilliseconds(-1))
                End If
                If .CmdProcessorUdpListenerEnabled Then
                    My.Application.CommandProcessor.StartUdpClient(.CmdProcessorUdpListenerPort)
                End If
                If .CmdProcessorSerialPortEnabled Then
                    My.Application.CommandProcessor.StartSerialConnection(.CmdProcessorSerialPort)
                End If

                ___BRDebug.Append("Loading Hardware Manager", DebugThis, DebugIndent.None)

                SetMainSplashAction(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.LoadingHardwareManagerEllipsisText)
                ' The hardware manager is loaded before favourites are built, since favourites
                ' take a reference to it.
                LoadHardwareManager()

            End With
        End With

        ' Favourites are created only when a Myriad database exists. They are wired to this
        ' application as callback and to the shared settings, media engine and hardware manager.
        If _MyriadDatabase IsNot Nothing Then
            SetMainSplashAction(MyriadDatabaseCore6.My.Resources.FavouritesResources.InitialisingFavouritesEllipsisText)
            Favourites = New FavouritesModel(_MyriadDatabase, _SharedSettings)
            With Favourites
                .AppCallback = Me
                .SharedSettings = _SharedSettings
                .MediaEngine = MediaEngine
                .HardwareManager = HardwareManager
            End With
        End If

        ' SmartInfo engines are created only when the feature is allowed, with forced enabling
        ' turned off.
        If AllowedFeatures.SmartInfo Then
            Dim forceEnable As Boolean = False
            SmartInfoEngines = New SmartInfoEngines(_MyriadDatabase, MyriadDatabase.DatabaseSettings.SmartInfo, forceEnable)
        End If

        ' The web service host combines the playout settings, the database, the media engine and
        ' the SmartInfo engine returned by GetEngine(0, 0).
        SharedWebServiceHost = New Connections.WebServiceHost(PlayoutSettings, MyriadDatabase, MediaEngine, SmartInfoEngines.GetEngine(0, 0, CmdLineSilent))

        ' When a hardware manager exists, the segue editor and media editor status lines are
        ' marked okay with the AppStartup tag.
        If HardwareManager IsNot Nothing Then
            HardwareManager.SetHardwareStatusLines(Of Hardware.SegEditorStatus)(2, HardwareLineStateEnum.okay, TimeSpan.FromSeconds(1), "AppStartup")
            HardwareManager.SetHardwareStatusLines(Of Hardware.MediaEditorStatus)(2, HardwareLineStateEnum.okay, TimeSpan.FromSeconds(1), "AppStartup")

        End If

        ___BRDebug.ExitMethod2(DebugThis, "")
        ' Reaching this point means every stage completed.
        Return ExitCodesEnum.Completed

    End Function

End Class
