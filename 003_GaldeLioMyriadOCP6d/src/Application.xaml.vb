Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Databases
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.OCP

''' <summary>
''' The console host of the now-playing outputs daemon, written after part 004's host: it reads the
''' profile's OcpSettings.xml, opens the directory and the Myriad database, hands the database to
''' OcpEngine (whose stations each need an OCP-enabled station enabler code) and starts the engine's
''' web host. The management service starts it with /Profile, /Database, /Stations and
''' /LaunchValidationKey and stops it through api/Application/RequestShutdown.
''' </summary>
Partial Public Class Application : Inherits System.Windows.Application
    ''' <summary>
    ''' Passed with MYRIADOCP_PRODUCT_ID in the ProductInfo used when the directory database is
    ''' opened in StartApplicationAsync.
    ''' </summary>
    Private Const MYRIADOCP_DIRECTORY_APPNAME As String = "Myriad OCP v6"
    Private Const MYRIADOCP_PRODUCT_ID As Integer = 10113

    ''' <summary>Held in a field because native code keeps only a pointer to this delegate.</summary>
    Private _ConsoleHandler As GeneralEx.PHANDLER_ROUTINE

    Friend Property LaunchValidationKey As String
    ''' <summary>
    ''' Forced to True in Application_Startup and passed to every open, connect and report call, so
    ''' none of them prompts.
    ''' </summary>
    Public CmdLineSilent As Boolean = False

    ''' <summary>Standard (non-pro) output limits for every station, whatever its enabler code allows.</summary>
    Public ForceStandardMode As Boolean = False

    ''' <summary>These values become the process exit code through Shutdown.</summary>
    Public Enum ExitCodesEnum
        Ok = 0
        NoProfileSelected = 1
        SharedSettingsLoadFailed = 13
        NoDatabasesFound = 51
        NoDatabaseSelected = 52
        DirectoryOpenFailed = 58
        DatabaseOpenFailed = 59
        ''' <summary>
        ''' Application_Exit skips cleanup for this code, because a second instance has opened
        ''' nothing.
        ''' </summary>
        AlreadyRunning = 99
    End Enum

    Public LoggingBasePath As String
    Public Property SharedSettings As SharedSettings
    Friend Property DirectoryDatabase As DirectoryDatabase
    Public Property MyriadDatabase As MyriadDatabase
    Public Property OcpSettings As New OcpSettings

    Friend _IsAzureStation As Boolean
    ''' <summary>
    ''' Set at the start of ShutdownApplicationAsync, before its first Await. Later callers (the
    ''' console handler, Ctrl+C, the Exit event) therefore return at once and cleanup runs a single
    ''' time.
    ''' </summary>
    Private _IsShutdown As Boolean

    ''' <summary>The cloud station's settings (Azure stations only).</summary>
    Public ReadOnly Property AzureSettings As AzureStorage.AzureSettings
        Get
            Return AzureStorage.CurrentSettings
        End Get
    End Property

    Friend ReadOnly Property OcpEngine As OcpEngine
        Get
            ' Nothing until a database has been opened and assigned, so callers can test it to
            ' know whether the engine is usable.
            Return If(MyriadDatabase Is Nothing, Nothing, OCP.OcpEngine.Current)
        End Get
    End Property

    ''' <summary>
    ''' Called from native code when the console is closed or signalled. It blocks on GetResult
    ''' until shutdown has finished, and returns True to mark the signal as handled.
    ''' </summary>
    Public Function ConsoleHandler(ctrlType As CtrlTypes) As Boolean
        GC.KeepAlive(_ConsoleHandler)
        If Not _IsShutdown Then
            Try
                Console.WriteLine(Localisation.My.Resources.GeneralResources.RequestingApplicationShutdown0EllipsisText, ctrlType.ToString)
                ' Exceptions are swallowed so that the handler still returns True whatever
                ' shutdown throws.
                ShutdownApplicationAsync(ExitCodesEnum.Ok, False).GetAwaiter().GetResult()
            Catch ex As Exception
            End Try
        End If
        Return True
    End Function

    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        CmdLineSilent = True ' Started by the management service: no prompts
        _ConsoleHandler = New GeneralEx.PHANDLER_ROUTINE(AddressOf ConsoleHandler)
        ' The delegate is stored in _ConsoleHandler before registration, so it stays reachable for
        ' as long as native code may call it.
        GeneralEx.SetConsoleCtrlHandler(_ConsoleHandler, True)

        Dim config As New DebugConfig(, Environment.GetCommandLineArgs().ToList, Nothing, Nothing)
        config.SuppressAllMessages = True

        Console.Title = $"{Info.ProductName} v{Info.Version}"
        Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.CommandLineColon0Text, Environment.CommandLine)

        LaunchValidationKey = GetArgStringSection(Environment.GetCommandLineArgs, "/LaunchValidationKey")
        Dim profileName As String = GetStringSection2(Environment.CommandLine, "/Profile")
        ' With no /Profile argument, the profile "Profile1" is used.
        If String.IsNullOrWhiteSpace(profileName) Then profileName = "Profile1"

        Dim stationKeyString As String = GetStringSection2(Environment.CommandLine, "/AzureStation")
        ' Only a key that SetStationKey accepts marks this as a cloud station. A failed connection
        ' ends the process with exit code 13; if the result is Nothing, the line printed is empty.
        If AzureStorage.SetStationKey(stationKeyString) Then
            _IsAzureStation = True
            Dim connectResult As BooleanResult = Await AzureStorage.ConnectToAzureAsync(True, profileName, AzureInfo.GetVaultTenantId, AzureInfo.GetVaultAppId, AzureInfo.GetVaultPassword, CmdLineSilent)
            If connectResult Is Nothing OrElse connectResult.Result = False Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(connectResult?.FailOrExceptionMessage)
                Console.ResetColor()
                Shutdown(ExitCodesEnum.SharedSettingsLoadFailed)
                Exit Sub
            End If
        End If

        AddHandler Console.CancelKeyPress, AddressOf CancelKeyPressHandler

        ' Logging is set up before the single-instance check, so a refused second launch is still
        ' logged.
        InitDebug(config, True)
        ___BRDebug.EnterMethod()

        If IsApplicationAlreadyRunning(CmdLineSilent) Then
            Shutdown(ExitCodesEnum.AlreadyRunning)
            Exit Sub
        End If

        ' Any non-Ok code becomes the process exit code. Shutdown raises Exit, and
        ' Application_Exit then closes whatever StartApplicationAsync had already opened.
        Dim startApplicationResult = Await StartApplicationAsync(profileName)
        If startApplicationResult <> ExitCodesEnum.Ok Then
            Shutdown(startApplicationResult)
            Exit Sub
        End If

        ' The engine is started only after StartApplicationAsync has loaded its settings from the
        ' opened database.
        Await OCP.OcpEngine.Current.StartupAsync(CmdLineSilent)

        Console.ForegroundColor = ConsoleColor.Green
        Console.WriteLine($"OCP stations running: {OCP.OcpEngine.Current.OCPStations.Count}")
        Console.ResetColor()
        For Each station In OCP.OcpEngine.Current.OCPStations
            Console.WriteLine($"{station.StationId}: {station.StationInfo?.StationName}")
        Next
        Console.WriteLine(Localisation.My.Resources.GeneralResources.ReadyFullStopText)
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Steps run in dependency order: profile settings, a possible station override, shared
    ''' settings (which hold the SQL connection string), directory, database, stations, and engine
    ''' settings. Each failure returns its own exit code.
    ''' </summary>
    Private Async Function StartApplicationAsync(profileName As String) As Task(Of ExitCodesEnum)
        Console.WriteLine($"Profile: {profileName}")

        ' OcpSettings.xml: the initial database and the stations chosen; the stations' details are
        ' read from the database once it is open.
        Await OcpSettings.LoadProfileAsync(profileName, CmdLineSilent)
        Dim commandLineStations As String = GetStringSection2(Environment.CommandLine, "/Stations")
        ' For example, "3, x,5" gives StationIds 3 and 5, and unparseable parts are skipped.
        ' Because the list is cleared first, a value with no valid ids leaves no stations at all.
        ' Without the argument, the stations saved in the profile are kept.
        If commandLineStations > "" Then
            OcpSettings.StationIds.Clear()
            For Each part In commandLineStations.Split(","c)
                Dim stationId As Integer
                If Integer.TryParse(part.Trim, stationId) Then OcpSettings.StationIds.Add(stationId)
            Next
        End If

        ' Cloud stations take the shared settings fetched when connecting and only set the profile
        ' name. Every other case loads the profile's shared settings locally.
        If _IsAzureStation AndAlso AzureStorage.CurrentSettings.SharedSettings IsNot Nothing Then
            SharedSettings = AzureStorage.CurrentSettings.SharedSettings
            SharedSettings.ProfileName = profileName
        Else
            SharedSettings = New SharedSettings()
            SharedSettings.LoadProfile(profileName, False, MyriadDatabaseCore6.SharedSettings.LoadProfileReportingLevelFlags.None)
        End If
        LoggingBasePath = SharedSettings.FileLocations.GetLogPath(MyriadDatabaseCore6.SharedSettings.FileLocationsClass.LogPathTypeEnum.General)

        Dim productInfo As New ProductInfo("NoLicense", "NOPSQUID", MYRIADOCP_DIRECTORY_APPNAME, MYRIADOCP_PRODUCT_ID)
        Dim directoryDb As New DirectoryDatabase(productInfo)
        directoryDb.LoadProfile(profileName, True)
        directoryDb.SqlConnectionSettings = New SqlConnectionSettings(SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString)
        Try
            ' A False result and an exception both end startup with DirectoryOpenFailed (58). The
            ' directory is assigned to the property only after it opens.
            If Not Await directoryDb.OpenDefaultDatabaseAsync(True, CmdLineSilent) Then Return ExitCodesEnum.DirectoryOpenFailed
        Catch ex As Exception
            ReportError(MyriadDatabaseCore6.My.Resources.DatabaseResources.OpeningTheDirectoryDatabaseErrorText, ex, CmdLineSilent)
            Return ExitCodesEnum.DirectoryOpenFailed
        End Try
        DirectoryDatabase = directoryDb

        ' Database order: /Database first, then the profile's initial database.
        Dim connectionString = SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString
        Dim databaseName As String = GetStringSection2(Environment.CommandLine, "/Database")
        ' An absent /Database, or one naming a database that does not exist, falls back to the
        ' profile's InitialDatabase. If that is empty too, startup fails with NoDatabaseSelected
        ' (52).
        If databaseName = "" OrElse Not Await Databases.CheckDatabaseExistsAsync(connectionString, databaseName, CmdLineSilent) Then
            databaseName = OcpSettings.InitialDatabase
        End If
        If databaseName = "" Then
            Console.WriteLine("No database specified, could not determine correct database")
            Return ExitCodesEnum.NoDatabaseSelected
        End If

        Dim database As New MyriadDatabase(Nothing, SharedSettings.FileLocations, DirectoryDatabase)
        If Not Await database.OpenDatabaseAsync(databaseName, connectionString, New OpenDatabaseParams(True, CmdLineSilent)) Then
            Return ExitCodesEnum.DatabaseOpenFailed
        End If
        ' Assigned only after a successful open, so the OcpEngine property stays Nothing on
        ' failure.
        MyriadDatabase = database
        ' The first database opened successfully is saved into the profile, and later launches
        ' without /Database use it.
        If OcpSettings.InitialDatabase = "" Then
            OcpSettings.InitialDatabase = databaseName
            OcpSettings.SaveProfile()
        End If

        Await OcpSettings.ReadStationsAsync(CmdLineSilent)

        ' Each station is added only with an OCP-enabled station enabler code (OcpEngine.AddStationAsync).
        Await OCP.OcpEngine.Current.LoadSettingsAsync(MyriadDatabase)
        Return ExitCodesEnum.Ok
    End Function

    Friend Async Function ShutdownApplicationAsync(exitCode As ExitCodesEnum, remoteShutdownRequest As Boolean) As Task
        If _IsShutdown Then Exit Function
        _IsShutdown = True

        If MyriadDatabase IsNot Nothing Then
            ' The engine and its listeners are stopped before the database they were loaded from
            ' is closed.
            OCP.OcpEngine.Current.Shutdown()
            OCP.OcpEngine.Current.ShutdownListeners()
            MyriadDatabase.CloseDatabase()
            MyriadDatabase = Nothing
        End If

        If DirectoryDatabase IsNot Nothing Then
            ' Close errors are swallowed so that shutdown carries on to flushing logs and ending
            ' the process. On failure, DirectoryDatabase stays set.
            Try
                Await DirectoryDatabase.CloseDatabaseAsync(CmdLineSilent)
                DirectoryDatabase = Nothing
            Catch ex As Exception
            End Try
        End If

        FlushAsyncLogs()
        Try
            ' Shutdown raises Exit, and Application_Exit sees _IsShutdown already set and does
            ' nothing more.
            My.Application.Shutdown(exitCode)
        Catch ex As Exception
        End Try
    End Function

    Private Async Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        ' This catches exits that did not pass through ShutdownApplicationAsync, such as startup
        ' failures that call Shutdown directly, so whatever was opened gets closed.
        If Not _IsShutdown AndAlso e.ApplicationExitCode <> ExitCodesEnum.AlreadyRunning Then
            Await ShutdownApplicationAsync(ExitCodesEnum.Ok, False)
        End If
    End Sub

    Private Sub CancelKeyPressHandler(sender As Object, e As ConsoleCancelEventArgs)
        ' Cancelling stops the runtime from killing the process on Ctrl+C, which leaves time for
        ' the orderly shutdown below.
        e.Cancel = True
        Try
            ' CancelKeyPress is raised on another thread, so shutdown is handed to the dispatcher
            ' to run on the application's own thread. Errors while dispatching are ignored.
            DispatchService.Invoke(Async Sub()
                                       Await ShutdownApplicationAsync(ExitCodesEnum.Ok, False)
                                   End Sub)
        Catch ex As Exception
        End Try
    End Sub

End Class
