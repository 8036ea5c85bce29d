' Runs a Windows service, or the same logic as an interactive console program, that loads a named
' profile, opens the directory database and the main database, and registers this machine as a
' location. It then starts a task scheduler and an OWIN HTTP API, and launches the configured
' helper daemons as child processes. OnStart runs the whole sequence synchronously, and each fatal
' step logs through LogStartupFailed, stops the service and exits the process with a nonzero code.
' OnStop undoes it in reverse: it cancels MainCTS, disposes the listener, shuts down the task
' manager, closes child processes and then closes both databases. The shared fields hold the
' profile, settings, databases and task manager so that shared methods and event handlers can
' reach them. Main picks install, uninstall, console or service-host mode from the arguments.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.ServiceProcess
Imports GaldeLio
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports DrasaRix.MyriadManagementSvc6.My.Resources
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports Microsoft.Owin.Hosting

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class ManagementService6
  Inherits ServiceBase


  ''' <summary>
  ''' Passed with RAYGUN_API_KEY to AppMetrics.InitializeApplication at the start of OnStart, before
  ''' any step that can track an exit event.
  ''' </summary>
  Private Const MYRIADSERVICE_APPINSIGHTS_CONNSTRING As String = "InstrumentationKey=<your-instrumentation-key>;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/"
  Public AppMetrics As New GaldeLio.Common6.Metrics
  Private Const RAYGUN_API_KEY As String = "<your-raygun-api-key>"


  ''' <summary>
  ''' RunProcess hands this token to every ProcessRunner it creates. OnStop cancels it first, so
  ''' runners see the shutdown before CloseProcessesAsync asks them to close.
  ''' </summary>
  Friend MainCTS As New Threading.CancellationTokenSource

  ''' <summary>
  ''' _Processes is only read or changed while this object is locked. RunProcess adds to it, and
  ''' CloseProcessesAsync takes a snapshot and later clears it.
  ''' </summary>
  ReadOnly _ProcessesLockObject As New Object
  ReadOnly _Processes As New List(Of ProcessRunner)

  ''' <summary>
  ''' Kept in a field so the delegate given to SetConsoleCtrlHandler stays referenced and is not
  ''' garbage collected while native code may still call it.
  ''' </summary>
  Private _ConsoleHandler As GeneralEx.PHANDLER_ROUTINE

#Region "Shared Variables"

  ''' <summary>
  ''' RunAsConsole sets this before it calls OnStart. OnStart only parses the arguments when the
  ''' value is still blank.
  ''' </summary>
  Friend Shared ProfileName As String = Nothing

  Friend Shared TaskManager As MyriadTaskManager
  Friend Shared ServiceSettings As ManagementServiceSettings
  Friend Shared SharedSettings As SharedSettings

  ''' <summary>
  ''' Declared WithEvents, so assigning a database to this field also attaches
  ''' MyriadDatabase_LogActionEvent to its LogActionEvent.
  ''' </summary>
  Friend Shared WithEvents MyriadDatabase As MyriadDatabase
  Const MYRIAD_DIRECTORY_APPNAME As String = "Myriad Management Service v6"
  Const MYRIADPLAYOUT_PRODUCT_ID As Integer = 10105
  ''' <summary>
  ''' Set only after the directory database has opened and passed the security-area check. It is
  ''' shared so that AddEventToDirectoryAsync and the task manager can reach it.
  ''' </summary>
  Friend Shared _DirectoryDatabase As DirectoryDatabase

#End Region

  ''' <summary>
  ''' Holds the OWIN host started by StartupListener. Disposing it in ShutdownListeners stops the
  ''' HTTP API.
  ''' </summary>
  Private _WebAppHost As IDisposable

  Private components As System.ComponentModel.IContainer

  ''' <summary>
  ''' Win32 import. Passing -1 attaches to the console of the parent process.
  ''' </summary>
  Private Declare Function AttachConsole Lib "kernel32.dll" (dwProcessId As Integer) As Boolean

  Public Sub New()
    MyBase.New()
    InitializeComponent()
  End Sub


#Region "Service Methods"


  ''' <summary>
  ''' Shared so that the shared task-manager startup and the AppLog property use the same logger.
  ''' OnStart configures it once both databases are open.
  ''' </summary>
  Shared ReadOnly _AppLog As New AppLog

  ''' <summary>
  ''' Every async call here is blocked on with GetAwaiter.GetResult, so the service control manager
  ''' waits for the whole startup. RunAsConsole calls this method directly as well.
  ''' </summary>
  Protected Overrides Sub OnStart(ByVal args() As String)
    ' Debug output has to be initialised before the EnterMethod and Append calls that follow.
    InitDebug(New DebugConfig("", args.ToList, Nothing, Nothing) With {.SuppressAllMessages = True}, True)
    EnterMethod()

    Append($"Args: {String.Join(",", args)}", DebugMode.Debug, DebugIndent.None)

    Append("Setting library debug modes", DebugMode.Debug, DebugIndent.None)
    ' The same SharedConfig goes to each library, so their debug output follows this process's
    ' settings.
    CommonShared.SetDebugMode(SharedConfig)
    DirectoryShared.SetDebugMode(SharedConfig)
    MediaEngCoreShared.SetDebugMode(SharedConfig)
    DbCoreShared.SetDebugMode(SharedConfig)


    AppMetrics.InitializeApplication(New Metrics.InitMetricsParams(MYRIADSERVICE_APPINSIGHTS_CONNSTRING, RAYGUN_API_KEY, False))

    ' Takes the first argument that starts with /Profile and has GetStringSection2 split it on '='
    ' and a space.
    If String.IsNullOrWhiteSpace(ProfileName) Then
      ProfileName = GetStringSection2(args.FirstOrDefault(Function(s) s.StartsWith("/Profile")), "/Profile", "=", False, " ", True)
    End If
    If String.IsNullOrWhiteSpace(ProfileName) Then
      ' Falls back to Profile1, the same default that Main uses when installing.
      ProfileName = "Profile1"
    End If
    Append($"ProfileName: {ProfileName}", DebugMode.Debug, DebugIndent.None)

    ' A SecurityException here aborts startup with a hint to run as Administrator. Any other
    ' exception is swallowed, so a failed informational write does not stop the service.
    Try
      EventLog.WriteEntry(String.Format(DatabaseResources.LoadingProfile0Text, ProfileName))
    Catch ex As Security.SecurityException
      Dim message As String = ReportError("writing to the Windows Application Event Log - try running this application as Administrator the first time", ex, True)
      LogStartupFailed(message)
      [Stop]()
      Environment.[Exit](-1)
      Return
    Catch ex As Exception

    End Try

#Region "Load Service profile"

    ServiceSettings = New ManagementServiceSettings
    ' LoadProfile reports a profile folder or settings file it cannot read with a fail message. A
    ' missing file only reads as False, and the defaults are used.
    If ServiceSettings.LoadProfile(ProfileName).FailOrExceptionMessage() > "" Then
      LogStartupFailed(String.Format(DatabaseResources.CouldntLoadSettings0Text, ProfileName))
      [Stop]()
      Environment.[Exit](-1)
      Return
    End If

#End Region

#Region "Load Shared Settings"

    WriteEventLogEntry(DatabaseResources.LoadingProfileCheckingConnectionToSqlServerEllipsisText, EventLogEntryType.Information)
    SharedSettings = New SharedSettings
    ' Only Failed and CouldntLoadProfile abort startup. Every other result carries on.
    Dim loadResult As SharedSettings.LoadSettingsResultEnum = SharedSettings.LoadProfile(ProfileName, False, SharedSettings.LoadProfileReportingLevelFlags.None, True)
    Console.WriteLine($"{loadResult.ToString}")
    Select Case loadResult
      Case SharedSettings.LoadSettingsResultEnum.Failed, SharedSettings.LoadSettingsResultEnum.CouldntLoadProfile
        LogStartupFailed(String.Format(DatabaseResources.CouldntLoadProfile0Text, ProfileName))
        [Stop]()
        Environment.[Exit](-1)
        Return

      Case Else
    End Select
#End Region


#Region "Load Directory Database settings"

    Dim productInfo As New ProductInfo("NoLicense", "NOPSQUID", MYRIAD_DIRECTORY_APPNAME, MYRIADPLAYOUT_PRODUCT_ID)
    Dim directoryDatabase As New DirectoryDatabase(productInfo)
    With directoryDatabase
      .LoadProfile(ProfileName, True)
      ' Assigned after LoadProfile, so the connection string from the shared settings is the one
      ' used for the directory.
      .SqlConnectionSettings = New SqlConnectionSettings(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)

      ' The custom name is applied only when the flag is on and the name is non-empty. Otherwise
      ' DatabaseName keeps the value it was loaded with.
      If SharedSettings.FileLocations.UseCustomDirectoryName Then
        If SharedSettings.FileLocations.CustomDirectoryName > "" Then
          .DatabaseName = SharedSettings.FileLocations.CustomDirectoryName
        End If
      End If
    End With

    Try
      ' A False result and an exception both end the process with -1. Each case tracks a different
      ' reason string before exiting.
      If Not directoryDatabase.OpenDefaultDatabaseAsync(True, True).GetAwaiter.GetResult() Then
        LogStartupFailed(DatabaseResources.DirectoryDatabaseCouldNotBeOpenedText)
        AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "directoryOpenFailed"), Nothing)
        [Stop]()
        ExitMethod("Failed to open the Directory Database")
        Environment.[Exit](-1)
        Exit Sub
      End If

      EventLog.WriteEntry(String.Format(DatabaseResources.OpenedDirectoryDatabaseText, directoryDatabase.DatabaseName))
    Catch ex As Exception
      Dim message As String = ReportError("opening the Directory Database", ex, True)
      LogStartupFailed(String.Format(DatabaseResources.DirectoryDatabaseCouldNotBeOpenedErrorText, message))
      AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "directoryOpenDatabaseException"), Nothing)
      [Stop]()
      ExitMethod("Failed to open the Directory Database")
      Environment.[Exit](-1)
      Exit Sub
    End Try

    ' When the check fails, its ExitCodesEnum value becomes the process exit code, so the failing
    ' check can be told apart from the other -1 exits.
    Dim checkDirectoryResult As ExitCodesEnum = DbCoreShared.CheckDirectoryAppSecurityAreas(directoryDatabase, True).GetAwaiter.GetResult()
    If Not checkDirectoryResult = ExitCodesEnum.Success Then
      LogStartupFailed(String.Format(DatabaseResources.DirectoryDatabaseCouldNotBeCheckedToValidateDirectoryApplicationSecurityInformationColonText, checkDirectoryResult))
      AppMetrics.TrackEvent("Exit", Metrics.GetPropertiesFromPairsArray("reason", "directoryCheckAppSecurityAreasFailed", "FailCode", checkDirectoryResult.ToString), Nothing)
      [Stop]()
      ExitMethod($"Failed while checking the Directory Application and security information: {checkDirectoryResult}")
      Environment.[Exit](checkDirectoryResult)
      Exit Sub
    End If

#End Region

    Console.WriteLine(DatabaseResources.UserDatabaseColonText, directoryDatabase.DatabaseName)
    ' The database is published to the shared field only after every directory check has passed.
    _DirectoryDatabase = directoryDatabase
    ' The second argument is True when AzureStorage is not connected.
    _DirectoryDatabase.LogApplicationLoadedAsync(My.Application.Info, Not AzureStorage.IsConnected).GetAwaiter.GetResult()

    ' The database is chosen in this order: the /database argument, then the profile's
    ' InitialDatabase, then a scan of the server. For example, with no argument, no saved name and
    ' exactly one database found, that name is saved to the profile and used. Zero databases, or
    ' two or more, stop startup.
    Dim dbName As String = GetArgStringSection(args, "/database")
    Append($"CommandLine Database: {dbName}", DebugMode.Debug, DebugIndent.None)
    If String.IsNullOrWhiteSpace(dbName) Then
      If String.IsNullOrWhiteSpace(ServiceSettings.InitialDatabase) Then
        ' A Nothing result means the listing itself failed, which is reported differently from
        ' finding the wrong number of databases.
        Dim databaseList As List(Of DatabaseDescription) = Databases.ReadAllDatabaseDescriptions(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.MyriadDatabase, 2, True)
        If databaseList Is Nothing Then
          LogStartupFailed(String.Format(DatabaseResources.FailedWhileCheckingForAnyMyriadDatabasesAt0Text, SharedSettings.FileLocations.SqlConnectionSettings.ServerNameInstance))
          [Stop]()
          ExitMethod("Failed to find any Myriad Databases")
          Environment.[Exit](-1)
          Exit Sub
        End If
        If databaseList.Count = 1 Then
          ServiceSettings.InitialDatabase = databaseList(0).DBName
          ' Saving the name means later starts take it from the profile and skip the scan.
          ServiceSettings.SaveProfile()
        Else
          LogStartupFailed(String.Format(DatabaseResources.CouldNotDetermineWhichMyriadDatabaseToOpenFrom0Text, SharedSettings.FileLocations.SqlConnectionSettings.ServerNameInstance))
          [Stop]()
          ExitMethod("Could not determine which Myriad Database to open")
          Environment.[Exit](-1)
          Exit Sub
        End If
      End If
      dbName = ServiceSettings.InitialDatabase
    End If


#Region "Open Database(s)"

    Console.Write(DatabaseResources.OpeningMyriadDatabase0EllipsisText, dbName)
    Dim myriadDb As New MyriadDatabase(Nothing, SharedSettings.FileLocations, _DirectoryDatabase)
    If myriadDb.OpenDatabaseAsync(dbName, SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, True)).GetAwaiter.GetResult() Then
      Console.WriteLine(GeneralResources.SuccessText)
    Else
      Console.WriteLine(GeneralResources.FailedText)
      LogStartupFailed(String.Format(DatabaseResources.FailedToOpenMyriadDatabase0Text, dbName))
      [Stop]()
      ExitMethod("Failed to open the Myriad Database")
      Environment.[Exit](-1)
      Exit Sub
    End If
    EventLog.WriteEntry(String.Format(DatabaseResources.OpenedMyriadDatabaseText, dbName))
    Dim myMachineName As String = AzureStorage.GetEffectiveMachineName
    ' When there is no default location name, the description falls back to the formatted
    ' management-service text with the machine name.
    Dim myLocationDescription As String = AzureStorage.GetDefaultLocationName("Remote")
    If String.IsNullOrWhiteSpace(myLocationDescription) Then
      myLocationDescription = String.Format(ServiceDaemonResources.ManagementServiceOn0Text, myMachineName)
    End If
    ' On a non-Nothing result, the returned id goes into both SharedSettings and the database
    ' object. A Nothing result leaves both ids unchanged, and startup continues.
    Dim registerResult As IntegerResult = myriadDb.RegisterLocationAsync(New RegisterLocationParams(myMachineName, LocationInfo.SoftwareTypeEnum.ManagementService, GetApplicationInformationalVersion(CStr(True)), myLocationDescription, ProfileName)).GetAwaiter.GetResult()
    If registerResult IsNot Nothing Then
      SharedSettings.LocationId = registerResult.Result
      myriadDb.LocationId = registerResult.Result
    End If
    ' Assigned only after a successful open. RunAsConsole reads this field to decide whether
    ' startup got this far.
    MyriadDatabase = myriadDb

#End Region

    ' The log folder sits under the profile's local files directory.
    _AppLog.SetupLogging($"{GetLocalFilesDirectory(ProfileName)}\Logs\MyriadManagementService6", AppLog.FileFlags.SystemEvents)
    _AppLog.Add(AppLogItemStruct.SourceTypeEnum.Unknown, "", $"Loaded Profile {ProfileName}")
    ' Started after both databases are open, because the scheduler is given both of them.
    StartupTaskManagerAsync().GetAwaiter.GetResult()

#Region "Startup Listener"

    ' In silent mode a listener failure is reported and returns False without changing any
    ' firewall settings. Startup continues whatever the result.
    StartupListener(True)

#End Region

    With ServiceSettings
      ' Arguments shared by every child daemon: a debug switch that follows this process's
      ' DebugMode, then the profile and InitialDatabase sections built by AddStringSection2.
      Dim argStr As New List(Of String)
      Select Case DebugMode
        Case DebugMode.Debug : argStr.Add("/Debug")
        Case DebugMode.Max : argStr.Add("/DebugMax")
      End Select
      argStr.Add(AddStringSection2("", "/Profile", ProfileName, "=", False, " "))
      argStr.Add(AddStringSection2("", "/Database", ServiceSettings.InitialDatabase, "=", False, " "))

      If .StartPlayoutDaemon Then
        Dim fileName As String = .GetPlayoutDPath()
        ' ToList makes a copy, so the extra switches added for one daemon do not leak into the
        ' arguments of the next.
        Dim cmdLine As List(Of String) = argStr.ToList
        ' Adds the playout station id in invariant format, plus /LogStart when log playing is
        ' enabled.
        cmdLine.Add(String.Format(" /StationId={0}", ToInvariantString(.PlayoutStationId)))
        If .StartPlayoutLogPlaying Then
          cmdLine.Add("/LogStart")
        End If
        EventLog.WriteEntry(ServiceDaemonResources.StartingPlayoutDaemonText)
        ' The second argument is the URI the runner uses to ask that daemon to shut down.
        RunProcess(fileName, $"http://localhost:9180/BrMyriadPlayoutEngine/v6/api/Application/RequestShutdown", String.Join(" ", cmdLine))
      End If

      If .StartResDaemon Then
        Dim fileName As String = .GetResDPath()
        Dim cmdLine As List(Of String) = argStr.ToList
        EventLog.WriteEntry(ServiceDaemonResources.StartingResDaemonText)
        RunProcess(fileName, $"https://127.0.0.1:6947/BrMyriadRES/v6/api/Application/RequestShutdown", String.Join(" ", cmdLine))
      End If

      If .StartAutoImporterDaemon Then
        Dim fileName As String = .GetAutoImporterDPath()
        EventLog.WriteEntry(ServiceDaemonResources.StartingAutoimporterDaemonText)
        ' argStr is passed without a copy because nothing is added for this daemon.
        RunProcess(fileName, $"http://localhost:9180/BrMyriadAutoImporter/v6/api/Application/RequestShutdown", String.Join(" ", argStr))
      End If

      If .StartOcpDaemon Then
        Dim fileName As String = .GetOcpDPath()
        Dim cmdLine As List(Of String) = argStr.ToList
        ' The station ids are joined with commas, so ids 1 and 3 give /Stations=1,3.
        cmdLine.Add($" /Stations={String.Join(",", .OcpStationIds)}")
        EventLog.WriteEntry(ServiceDaemonResources.StartingOcpDaemonText)

        RunProcess(fileName, $"http://localhost:9180/BrMyriadOcp/v6/api/Application/RequestShutdown", String.Join(" ", cmdLine))
      End If
    End With

    ' The housekeeping timer starts last. OnStop stops it before closing the database.
    MyriadDatabase.StartHousekeepingTimer(True)

    AppMetrics.ApplicationStartupFinished()

  End Sub

  ''' <summary>
  ''' Shows the message in red on the console and writes an Error event. Event-log failures are
  ''' ignored because every caller exits straight afterwards.
  ''' </summary>
  Private Sub LogStartupFailed(message As String)
    Console.WriteLine()
    Console.ForegroundColor = ConsoleColor.Red
    Console.WriteLine(message)
    Console.ResetColor()
    Console.WriteLine()
    Try
      EventLog.WriteEntry(message, EventLogEntryType.Error)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' The whole method runs under the process lock. The runner is registered first, so
  ''' CloseProcessesAsync will close it even when it only attached to an existing process. If a
  ''' process with the exe's file name, without extension, is already running, the runner attaches
  ''' to the first match instead of starting another copy. If the lookup throws, a warning is logged
  ''' and a new instance is started.
  ''' </summary>
  Friend Sub RunProcess(exeFilename As String, shutdownUri As String, args As String)
    SyncLock _ProcessesLockObject
      Dim runner As ProcessRunner = New ProcessRunner(exeFilename, args, shutdownUri, MainCTS.Token)
      _Processes.Add(runner)
      Try
        Dim ps() As Process = Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(exeFilename))
        If ps IsNot Nothing AndAlso ps.Count > 0 Then
          runner.AttachToProcess(ps.FirstOrDefault)
          Exit Sub
        End If
      Catch ex As Exception
        EventLog.WriteEntry(String.Format(DatabaseResources.FailedToStart01Text, exeFilename, args), EventLogEntryType.Warning)
      End Try
      runner.StartApplication()
    End SyncLock
  End Sub

  ''' <summary>
  ''' Copies the list under the lock and then closes all runners at once outside it, since VB does
  ''' not allow Await inside SyncLock. The list is cleared only after every close has finished.
  ''' </summary>
  Friend Async Function CloseProcessesAsync() As Task
    EnterMethod2(DebugMode.Debug, "")
    Dim runners As List(Of ProcessRunner)
    SyncLock _ProcessesLockObject
      runners = _Processes.ToList
    End SyncLock

    Await Task.WhenAll(runners.Select(Async Function(runner As ProcessRunner)
                                        WriteEventLogEntry(String.Format(DatabaseResources.Stopping0Text, runner.ProcessFilename))
                                        Await runner.CloseProcessAsync(True)
                                        WriteEventLogEntry(String.Format(DatabaseResources.Stopped0Text, runner.ProcessFilename))
                                      End Function))

    SyncLock _ProcessesLockObject
      _Processes.Clear()
    End SyncLock
    ExitMethod2(DebugMode.Debug, "")
  End Function

  ''' <summary>
  ''' The order matters. The token is cancelled, the HTTP listener stops so no new requests arrive,
  ''' then the task manager and child processes shut down, and only then are the databases closed
  ''' that those earlier parts use. A task-manager failure is logged as a warning and shutdown
  ''' continues.
  ''' </summary>
  Protected Overrides Sub OnStop()
    EnterMethod2(DebugMode.Debug, "")
    MainCTS.Cancel(False)

    WriteEventLogEntry(DatabaseResources.ShuttingDownListenersText)
    ShutdownListeners()

    Try
      WriteEventLogEntry(DatabaseResources.ShuttingDownTaskManagerText)
      ShutdownTaskManagerAsync().GetAwaiter().GetResult()
    Catch ex As Exception
      WriteEventLogEntry(String.Format(DatabaseResources.FailedToShutDownTaskManagerText, ex.Message), EventLogEntryType.Warning)
    End Try

    WriteEventLogEntry(DatabaseResources.StoppingAnyChildProcessesText)
    CloseProcessesAsync().GetAwaiter.GetResult()

    If MyriadDatabase IsNot Nothing Then
      WriteEventLogEntry(DatabaseResources.ClosingMyriadDatabaseText)
      ' The housekeeping timer is stopped before the close, so it cannot run against a closed
      ' database.
      MyriadDatabase.StopHouseKeepingTimer()
      MyriadDatabase.CloseDatabase()
      MyriadDatabase = Nothing
    End If

    If _DirectoryDatabase IsNot Nothing Then
      WriteEventLogEntry(DatabaseResources.ClosingDirectoryDatabaseText)
      With _DirectoryDatabase
        ' The guard is needed because calling GetAwaiter on a Nothing task would throw.
        Dim closeResult As Task = .CloseDatabaseAsync(True)
        If closeResult Is Nothing Then
          ' nothing is open to close
        Else
          closeResult.GetAwaiter.GetResult()
        End If
      End With
      _DirectoryDatabase = Nothing
    End If

    ' Telemetry is flushed last, so events recorded during shutdown are included.
    Metrics.Flush(True)

    ExitMethod2(DebugMode.Debug, "")
  End Sub

  ''' <summary>
  ''' The console write and the event-log write each have their own Try, so a failure in one never
  ''' blocks the other.
  ''' </summary>
  Private Sub WriteEventLogEntry(message As String, Optional type As EventLogEntryType = EventLogEntryType.Information)
    Append($"WriteEventLogEntry [{type.ToString}]: '{message}' ", DebugMode.Debug, DebugIndent.None)
    Try
      Console.WriteLine(message)
    Catch ex As Exception
    End Try
    Try
      EventLog.WriteEntry(message, type)
    Catch ex As Exception
    End Try
  End Sub

#End Region

  ''' <summary>
  ''' Returning True tells Windows the console control event was handled, so its default handler
  ''' does not end the process.
  ''' </summary>
  Function ConsoleHandler(ctrlType As CtrlTypes) As Boolean
    GC.KeepAlive(_ConsoleHandler)
    Return True
  End Function

  ''' <summary>
  ''' Picks a profile, interactively if needed, runs the same OnStart as the service, then loops on
  ''' key presses. Leaving the loop calls Stop, and ServiceBase.Stop runs OnStop.
  ''' </summary>
  Public Sub RunAsConsole(ByVal args() As String)
    ProfileName = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
    If "" = ProfileName Then
      ' With no profiles found, a Profile1 entry is added, and a single profile is used without
      ' asking. With three profiles, the menu lists 1 to 3, and typing 2 selects list index 1.
      ' Non-numeric input, or input that IsInRange rejects, shows the menu again.
      Dim profileList As List(Of ProfileDescription) = Profiles.ReadAllProfiles(ProfileDescription.LocationTypeFlags.All)
      If profileList.Count = 0 Then
        profileList.Add(New ProfileDescription(ProfileDescription.ProfileTypeEnum.Unknown, "Profile1", "Profile1"))
      End If
      ProfileName = profileList(0).ProfileName
      If profileList.Count > 1 Then
        ' ask which profile to use
        While True
          Console.WriteLine("")
          Console.WriteLine(GeneralResources.AvailableProfilesColonText)
          For n As Integer = 1 To profileList.Count
            Console.WriteLine("{0} : {1}", n, profileList(n - 1).Caption)
          Next
          Console.WriteLine(DatabaseResources.WhichProfileNumberDoYouWantToLoad1To0QuestionText, profileList.Count)
          Dim choice As String = Console.ReadLine()
          If IsNumeric(choice) Then
            Dim choiceValue As Double = Val(choice)
            If IsInRange(choiceValue, 1, profileList.Count) Then
              ProfileName = profileList(CInt(choiceValue - 1)).ProfileName
              Exit While
            End If
          End If
          Console.WriteLine(DatabaseResources.InvalidSelectionText)
        End While
      End If
    End If
    WriteEventLogEntry(String.Format(DatabaseResources.LoadingProfile0EllipsisText, ProfileName))
    OnStart(args)
    ' Nothing here means startup ended before the main database was assigned, so the user is shown
    ' a message instead of the menu.
    If MyriadDatabase Is Nothing Then
      Console.WriteLine(DatabaseResources.PressAnyKeyToExitEllipsisText)
      Console.ReadKey()
      Exit Sub
    End If

    _ConsoleHandler = AddressOf ConsoleHandler
    GeneralEx.SetConsoleCtrlHandler(_ConsoleHandler, True)


    Console.WriteLine()
    While True
      Console.WriteLine()
      Console.WriteLine(ServiceDaemonResources.PressTKeyToEnterMyriadTaskManagementEllipsisText)
      Console.WriteLine(DatabaseResources.PressWKeyToOpenOpenapiInWebBrowserEllipsisText)
      Console.WriteLine(DatabaseResources.PressXKeyToExitEllipsisText)

      Dim key As ConsoleKeyInfo = Console.ReadKey()

      Select Case key.Key

        ' C with any modifier, such as Ctrl+C, leaves the loop just like X. A plain C keeps
        ' looping.
        Case ConsoleKey.C
          If key.Modifiers <> 0 Then Exit While

        Case ConsoleKey.T
          ' The task screen is cleared when it returns, so the menu is redrawn on a clean console.
          ShowAllMyriadTasksAsync().GetAwaiter.GetResult()
          Console.Clear()

        Case ConsoleKey.W
          ' Opens the local API address with /Swagger appended in the default browser.
          Process.Start(SharedFn.GetPlayoutManagementServiceAddress("127.0.0.1", 9180, False) & "/Swagger")

        Case ConsoleKey.X
          Exit While

      End Select
    End While

    [Stop]()

  End Sub

  ''' <summary>
  ''' Shared accessor for the single logger set up in OnStart.
  ''' </summary>
  Public Shared ReadOnly Property AppLog As AppLog
    Get
      Return _AppLog
    End Get
  End Property

  ''' <summary>
  ''' AddEventToDirectoryAsync is an Async Sub, so the database's event is not held up by the
  ''' directory write.
  ''' </summary>
  Private Shared Sub MyriadDatabase_LogActionEvent(sender As MyriadDatabase, eventItem As EventItem) Handles MyriadDatabase.LogActionEvent
    If eventItem Is Nothing = False Then
      AddEventToDirectoryAsync(eventItem) ' Run in background - no need to wait
    End If
  End Sub

  ''' <summary>
  ''' Binds the OWIN app on port 9180 for every host name. After an HttpListenerException, the
  ''' non-silent path can add a URL reservation and a firewall rule through netsh and then retries
  ''' the bind once.
  ''' </summary>
  Private Function StartupListener(silentMode As Boolean) As Boolean
    EnterMethod2(DebugMode.Debug, "")

    Const servicePort As Integer = 9180
    Dim serverPreBaseUrl As String = String.Format("http://+:{0}/", servicePort)
    ' The shared base path is appended to the port prefix with a trailing slash.
    Dim serverBaseUrl As String = serverPreBaseUrl & String.Format("{0}", SharedFn.PlayoutManagementServiceBasePath) & "/"

    Try
      _WebAppHost = WebApp.Start(Of Connections.StartupWebApp)(serverBaseUrl)
      Console.WriteLine(String.Format(InternetResources.ApiOpenedAt0Text, serverBaseUrl))
      ExitMethod2(DebugMode.Debug, "")
      ' Web app listener is started

      Return True

    Catch ex As Exception When TypeOf ex?.InnerException Is Net.HttpListenerException
      ReportError($"starting the WebApp HTTP listener", ex, True, False)
      If silentMode Then
        ExitMethod2(DebugMode.Debug, "Failed")
        Return False
      End If

      Dim serviceAccount As String = GetEveryoneSecurityGroupName()

      If silentMode Then
        ' cannot prompt...
        ExitMethod2(DebugMode.Debug, "Cannot prompt for opening firewall in Daemon mode, trying anyway...")
      Else
        If Not Firewall.PromptForFirewallFix(serverPreBaseUrl, serviceAccount) Then
          ExitMethod2(DebugMode.Debug, "User declined to try NETSH running automatically")
          Return False
        End If
      End If

      ' Retries the bind once, and only after both netsh commands have run.
      If SetupFirewallOptions(serverPreBaseUrl, servicePort, silentMode) Then
        Try
          _WebAppHost = WebApp.Start(Of Connections.StartupWebApp)(serverBaseUrl)
          ExitMethod2(DebugMode.Debug, "")
          Return True
        Catch ex2 As Exception
          ReportError(GeneralResources.RequestWebListenerForHTTPRequestsErrorText, ex2, silentMode)
          ' Shows the HTTP service information for the port so the failed retry can be diagnosed.
          Firewall.DisplayHttpServiceInformation(servicePort)
          ExitMethod2(DebugMode.Debug, "retry Failed")
          Return False
        End Try
      Else
        ExitMethod2(DebugMode.Debug, "Failed to SetupNetShOptions")
        Return False
      End If

    Catch ex As Exception
      ReportError(GeneralResources.StartingTheHTTPListenerErrorText, ex, silentMode)
      ExitMethod2(DebugMode.Debug, "Failed")
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Runs two netsh commands one after the other: a URL reservation for the Everyone group, then an
  ''' inbound TCP allow rule for the port. Each command is polled every 100 ms until it exits. A
  ''' failure in the second command is reported with the port number, and any other failure as a
  ''' general HTTP-permission error.
  ''' </summary>
  Friend Function SetupFirewallOptions(baseUrl As String, servicePort As Integer, silentMode As Boolean) As Boolean
    EnterMethod2(DebugMode.Debug, "")
    Try
      Dim serviceAccount As String = GetEveryoneSecurityGroupName()

      Dim psiNetshReservation As New ProcessStartInfo("netsh.exe", $"http add urlacl url={baseUrl} user=""{serviceAccount}""")
      ' The runas verb requests elevation. If the user declines the prompt, Process.Start throws,
      ' and the outer Catch handles it.
      psiNetshReservation.Verb = "runas"

      Using reservationProcess As Process = Process.Start(psiNetshReservation)
        While Not reservationProcess.HasExited
          Threading.Thread.Sleep(100)
        End While
      End Using

      Try
        Dim sArg As String = $"advfirewall firewall add rule name=""Myriad HTTP Connection"" dir=in action=allow protocol=TCP localport={ToInvariantString(servicePort)}"
        Dim psiNetshFW As New ProcessStartInfo("netsh.exe", sArg)
        psiNetshFW.Verb = "runas"

        Using firewallProcess As Process = Process.Start(psiNetshFW)
          While Not firewallProcess.HasExited
            Threading.Thread.Sleep(100)
          End While
        End Using

        ExitMethod2(DebugMode.Debug, "")
        Return True
      Catch ex As Exception
        ReportError(String.Format(InternetResources.OpeningPortErrorText, ToInvariantString(servicePort)), ex, silentMode)
        ExitMethod2(DebugMode.Debug, $"failed to open FW port")
        Return False
      End Try

    Catch ex As Exception
      ReportError(InternetResources.RequestWindowsToAllowHTTPRequestsErrorText, ex, silentMode)
      ExitMethod2(DebugMode.Debug, "retry Failed")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' The field is cleared after disposal, so a second call does nothing.
  ''' </summary>
  Public Sub ShutdownListeners()
    EnterMethod2(DebugMode.Debug, "")

    If _WebAppHost IsNot Nothing Then
      _WebAppHost.Dispose()
    End If
    _WebAppHost = Nothing

    ExitMethod2(DebugMode.Debug, "")
  End Sub

  <DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' The base Dispose runs in Finally, so it still happens if disposing the container throws.
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  ''' <summary>
  ''' The main entry point for the process
  ''' </summary>
  <MTAThread()>
  <DebuggerNonUserCode()>
  Shared Sub Main(args() As String)
    ' Created before the arguments are parsed, so its AppMetrics can record install and uninstall
    ' events.
    Dim servicesToRun As New ManagementService6

    ' Only the first /i or /u argument takes effect. Both return before the service or console
    ' mode runs.
    If args.Any Then
      For Each arg As String In args
        Select Case arg.ToLower
          Case "/i"
            ' InstallService
            Dim installProfileName As String = GetStringSection2(args.FirstOrDefault(Function(s) s.StartsWith("/Profile")), "/Profile", "=", False, " ", True)
            If installProfileName = "" Then installProfileName = "Profile1"
            Append($"CommandLine: Install Service", DebugMode.Debug, DebugIndent.None)
            servicesToRun.AppMetrics?.TrackEvent("InstallService")
            ' Attaches to the caller's console so the installer's output appears in the window
            ' that launched it.
            AttachParentConsole()
            Configuration.Install.ManagedInstallerClass.InstallHelper({Assembly.GetExecutingAssembly().Location})
            ' Starts the newly installed service with a 30000 ms timeout and the profile chosen on
            ' the command line.
            ServiceMethods.StartServiceAsync("MyriadManagementService6", 30000, False, installProfileName).GetAwaiter.GetResult()
            Exit Sub
          Case "/u"
            ' UninstallService
            Append($"CommandLine: Uninstall Service", DebugMode.Debug, DebugIndent.None)
            servicesToRun.AppMetrics?.TrackEvent("UninstallService")
            AttachParentConsole()
            ' The service is stopped before it is uninstalled, with the same 30000 ms timeout.
            ServiceMethods.StopService("MyriadManagementService6", 30000, False)
            Configuration.Install.ManagedInstallerClass.InstallHelper({"/u", Assembly.GetExecutingAssembly().Location})
            Exit Sub
        End Select
      Next
    End If

    ' UserInteractive is False when the service control manager launches the process, so that path
    ' hands the instance to ServiceBase.Run.
    If Environment.UserInteractive Then
      servicesToRun.RunAsConsole(args)
    Else
      Run(New ServiceBase() {servicesToRun})
    End If
  End Sub

  <DebuggerStepThrough()>
  Private Sub InitializeComponent()
    ' 
    ' ManagementService6
    '     
    Me.ServiceName = "MyriadManagementService6"

  End Sub

  ' it appears that the only way to have run as a service, and also console application is to use p/invoke for this
  Private Shared Sub AttachParentConsole()
    Try
      ' The return value is ignored, so a process without a parent console carries on normally.
      AttachConsole(-1)
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' If a TaskManager already exists, this returns success without starting a second one. Otherwise
  ''' it creates one on the shared logger and starts its scheduler with both databases.
  ''' </summary>
  Private Shared Async Function StartupTaskManagerAsync() As Task(Of BooleanResult)
    If TaskManager IsNot Nothing Then
      Return BooleanResult.TrueResult()
    End If

    Console.WriteLine(DatabaseResources.StartingTaskSchedulerEllipsisText)
    TaskManager = New MyriadTaskManager(_AppLog)
    Dim startResult As BooleanResult = Await TaskManager.StartupTaskSchedulerAsync(MyriadDatabase, _DirectoryDatabase, True)
    ' A Nothing result falls into the success branch, because a Nothing message is not greater
    ' than an empty string.
    If startResult?.FailOrExceptionMessage() > "" Then
      Console.ForegroundColor = ConsoleColor.Red
      Console.WriteLine()
      Console.WriteLine(startResult.FailOrExceptionMessage())
      Console.WriteLine()
      Console.ResetColor()
    Else
      Console.WriteLine(DatabaseResources.StartingTaskSchedulerCompleteText)
    End If
    Return startResult
  End Function

  ''' <summary>
  ''' Returns an empty result when there is no task manager. Otherwise the field is cleared even
  ''' after a reported failure, so a later StartupTaskManagerAsync builds a fresh manager.
  ''' </summary>
  Private Shared Async Function ShutdownTaskManagerAsync() As Task(Of VoidResult)
    If TaskManager Is Nothing Then
      Return New VoidResult
    End If

    Console.WriteLine(DatabaseResources.ShutdownTaskSchedulerEllipsisText)
    Dim shutdownResult As VoidResult = Await TaskManager.ShutdownTaskSchedulerAsync()
    If shutdownResult?.FailOrExceptionMessage() > "" Then
      Console.ForegroundColor = ConsoleColor.Red
      Console.WriteLine()
      Console.WriteLine(shutdownResult.FailOrExceptionMessage())
      Console.WriteLine()
      Console.ResetColor()
    Else
      Console.WriteLine(DatabaseResources.ShutdownTaskSchedulerCompleteText)
    End If
    TaskManager.Shutdown()
    TaskManager = Nothing
    Return shutdownResult
  End Function

  Private Async Function ShowAllMyriadTasksAsync() As Task
    ' If the read fails or returns Nothing, a red message is shown and control goes back to the
    ' menu.
    Dim tasksResult As ObjectResult(Of List(Of MyriadTaskInfo)) = Await MyriadDatabase.MyriadTasksStorage.ReadAllMyriadTasksAsync(New MyriadTaskStorage.ReadAllTaskParams())
    If tasksResult Is Nothing OrElse tasksResult?.FailOrExceptionMessage() > "" Then
      Console.ForegroundColor = ConsoleColor.Red
      Console.WriteLine(String.Format(DatabaseResources.FailedToReadMyriadTasksFromDatabaseText, tasksResult?.FailOrExceptionMessage()))
      Console.ResetColor()
      Return
    End If

    Console.Clear()
    Console.WriteLine()
    Console.WriteLine()
    Console.WriteLine("--------------------------------------------")
    Console.WriteLine(DatabaseResources.MyriadTasksManagementText)
    Console.WriteLine("--------------------------------------------")
    Console.WriteLine()
    Console.WriteLine("{0} {1}:", tasksResult.Result.Count, DatabaseResources.TasksWithBracketsText)
    Console.WriteLine()

    For Each taskInfo As MyriadTaskInfo In tasksResult.Result
      ' Disabled tasks get a prefix. A task with no completion time shows an empty value.
      Console.WriteLine(String.Format("    {0} : {1}{2} ""{3}"" ({4}), Last Completed: {5}",
                                      taskInfo.Reference,
                                      If(Not taskInfo.IsEnabled, GeneralResources.DisabledWithBracketsText & " ", ""),
                                      taskInfo.TaskType,
                                      taskInfo.Title,
                                      taskInfo.SchedulePatternDescription,
                                      If(CStr(taskInfo.CompletedDateTimeUtc), "")))
    Next

    Console.WriteLine()
    Console.WriteLine(DatabaseResources.EnterTaskReferenceToRunOrPressEnterToContinueText)
    Dim reference As String = Console.ReadLine()
    If String.IsNullOrWhiteSpace(reference) Then
      Return
    End If

    ' Val turns the typed text into a number that is compared with Reference, so typing 12 matches
    ' the task with reference 12. Text that matches no task simply returns.
    Dim selectedTask As MyriadTaskInfo = tasksResult.Result.FirstOrDefault(Function(info) info.Reference = Val(reference))
    If selectedTask Is Nothing Then
      Return
    End If

    ' Waits for a key after triggering the task, so its output stays visible until RunAsConsole
    ' clears the screen.
    Await TaskManager.TriggerMyriadTaskAsync(selectedTask.Reference)
    Console.WriteLine()
    Console.WriteLine(DatabaseResources.PressAnyKeyToContinueText)
    Console.ReadKey()
  End Function

  ''' <summary>
  ''' Callers do not wait for this Async Sub. Events are dropped whenever the directory database is
  ''' Nothing, such as before startup assigns it or after OnStop clears it.
  ''' </summary>
  Public Shared Async Sub AddEventToDirectoryAsync(eventItem As EventItem)
    If _DirectoryDatabase IsNot Nothing Then
      Await _DirectoryDatabase.AddEventAsync(eventItem)
    End If
  End Sub

End Class
