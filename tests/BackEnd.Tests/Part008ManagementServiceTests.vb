Imports System.IO
Imports System.Net.Http
Imports System.Net.Sockets
Imports DrasaRix.MyriadManagementSvc6
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Part 008, the management service, run as its own program under Mono's service host
''' (mono-service), on the Web API port its code fixes (9180, served on localhost here). It gets a
''' profile of its own, written by its ManagementServiceSettings, and two stand-in daemons beside its
''' folder that record the arguments they are started with, or part 003's own program as its OCP
''' daemon (with the WPF stand-in on MONO_PATH, as the README starts the daemons).
''' </summary>
Public Class Part008ServiceRun
    Implements IDisposable

    ''' <summary>
    ''' The port is fixed, so every class that starts the service shares the collection below and
    ''' they never run at the same time.
    ''' </summary>
    Public Const BaseUrl As String = "http://localhost:9180/BrMyriadPlayoutManagement/v6/api/"

    ''' <summary>
    ''' Only eight hex digits of the GUID are used, keeping the profile name short.
    ''' </summary>
    Public ReadOnly Property ProfileName As String = "Part008-" & Guid.NewGuid.ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Each run gets its own temporary folder holding the app, the daemon folders, the wpf folder
    ''' and the lock file.
    ''' </summary>
    Public ReadOnly Property Folder As String = Path.Combine(Path.GetTempPath(), "part008-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' This is set in the constructor from where the loaded settings keep their file.
    ''' </summary>
    Public ReadOnly Property ProfileFolder As String
    Public ReadOnly Property Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(10)}

    Private ReadOnly _Process As Process
    ''' <summary>
    ''' Lines from both standard output and standard error are collected here under a lock, because
    ''' they arrive on other threads.
    ''' </summary>
    Private ReadOnly _Output As New Text.StringBuilder

    ''' <summary>Starts the service with a profile whose settings choose the daemons, and waits until its API answers (or it exits).</summary>
    Public Sub New(withInitialDatabase As Boolean, extraArguments As String, Optional settingsFileText As String = Nothing, Optional realOcpDaemon As Boolean = False)
        Dim settings As New ManagementServiceSettings
        ' Loading binds the settings to the new profile; GetSettingsFilename then gives its file's
        ' location.
        settings.LoadProfile(ProfileName)
        ProfileFolder = Path.GetDirectoryName(settings.GetSettingsFilename())
        If withInitialDatabase Then settings.InitialDatabase = "Part008Initial"
        ' These saved values are what the tests later find in the daemons' arguments: station 7
        ' with log start, and OCP stations 3 and 5.
        settings.EnableManualMyriadTaskStart = False
        settings.StartPlayoutDaemon = True
        settings.PlayoutStationId = 7
        settings.StartPlayoutLogPlaying = True
        settings.StartOcpDaemon = True
        settings.OcpStationIds = New List(Of Integer) From {3, 5}
        settings.SaveProfile()
        ' The given text overwrites the saved file, so the service reads that text instead; the
        ' unreadable-settings test passes truncated XML.
        If settingsFileText IsNot Nothing Then File.WriteAllText(settings.GetSettingsFilename(), settingsFileText)

        Dim appFolder = Path.Combine(Folder, "app")
        Directory.CreateDirectory(appFolder)
        ' The service's built files are copied into the run's own app folder.
        CopyFiles(PartBuildFolder("008_DrasaRixMyriadManagementSvc6", "MyriadManagementService6.exe"), appFolder)
        WriteDaemon("MyriadPlayout", "MyriadPlayout6d.exe")
        If realOcpDaemon Then
            ' The real OCP program goes where the daemon script would otherwise be written, under
            ' the same path the script would have used.
            CopyFiles(PartBuildFolder("003_GaldeLioMyriadOCP6d", "MyriadOCP6d.exe"), Path.Combine(Folder, "Myriad Daemons", "MyriadOCP"))
        Else
            WriteDaemon("MyriadOCP", "MyriadOCP6d.exe")
        End If
        Dim wpfFolder = Path.Combine(Folder, "wpf")
        Directory.CreateDirectory(wpfFolder)
        ' PresentationFramework.dll is copied into a folder that becomes MONO_PATH for the service
        ' and, through it, the daemons.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PresentationFramework.dll"), Path.Combine(wpfFolder, "PresentationFramework.dll"))

        ' A run that just ended may still hold port 9180, so the service is not started until the
        ' port is free.
        WaitForFreePort()
        ' --no-daemon keeps mono-service in the foreground, so this Process is the service itself.
        ' -l puts the lock file in this run's folder, and -d sets the working directory to the app
        ' folder. The profile and any extra arguments follow the exe.
        Dim info As New ProcessStartInfo("mono-service", $"--no-daemon -l:{Path.Combine(Folder, "service.lock")} -d:{appFolder} {Path.Combine(appFolder, "MyriadManagementService6.exe")} /Profile={ProfileName} {extraArguments}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True}
        info.EnvironmentVariables("MONO_PATH") = wpfFolder
        _Process = Process.Start(info)
        ' The handlers are attached before reading begins, so no line is missed.
        AddHandler _Process.OutputDataReceived, Sub(s, e) AddOutput(e.Data)
        AddHandler _Process.ErrorDataReceived, Sub(s, e) AddOutput(e.Data)
        _Process.BeginOutputReadLine()
        _Process.BeginErrorReadLine()

        ' GetStatus is polled for up to 60 seconds, stopping early on success or when the process
        ' exits. The constructor returns either way, and tests check the outcome themselves.
        Dim deadline = Date.UtcNow.AddSeconds(60)
        While Date.UtcNow < deadline AndAlso Not _Process.HasExited
            Try
                ' Result wraps connection refusals and timeouts in AggregateException. Swallowing
                ' it makes an unready service simply mean another try.
                If Client.GetAsync(BaseUrl & "Application/GetStatus").Result.IsSuccessStatusCode Then Exit While
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(250)
        End While
    End Sub

    Private Sub AddOutput(line As String)
        ' A null line marks the end of a stream.
        If line Is Nothing Then Return
        SyncLock _Output
            _Output.AppendLine(line)
        End SyncLock
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock _Output
                Return _Output.ToString()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property HasExited As Boolean
        Get
            Return _Process.HasExited
        End Get
    End Property

    Public Function WaitForExit(seconds As Integer) As Integer?
        ' Nothing is returned if the process is still running after the given seconds.
        If Not _Process.WaitForExit(seconds * 1000) Then Return Nothing
        ' The parameterless wait also waits for the redirected output to be drained, so Output is
        ' complete when the exit code is returned.
        _Process.WaitForExit()
        Return _Process.ExitCode
    End Function

    ''' <summary>The arguments the stand-in daemon of that folder was started with, one per line.</summary>
    Public Function DaemonArguments(daemonFolder As String) As String()
        ' The daemon script writes args.txt beside itself when it is started.
        Dim file = Path.Combine(Folder, "Myriad Daemons", daemonFolder, "args.txt")
        Dim deadline = Date.UtcNow.AddSeconds(10)
        ' The wait is up to 10 seconds for the file, cut short if the service exits.
        While Not IO.File.Exists(file) AndAlso Date.UtcNow < deadline AndAlso Not _Process.HasExited
            Threading.Thread.Sleep(100)
        End While
        ' A daemon that never started gives an empty array, which the startup-failure test relies
        ' on.
        Return If(IO.File.Exists(file), IO.File.ReadAllLines(file), New String() {})
    End Function

    Public Function GetJson(relativeUrl As String) As JObject
        Return JObject.Parse(Client.GetStringAsync(BaseUrl & relativeUrl).Result)
    End Function

    Private Sub WriteDaemon(daemonFolder As String, exeName As String)
        Dim dir = Path.Combine(Folder, "Myriad Daemons", daemonFolder)
        Directory.CreateDirectory(dir)
        Dim exe = Path.Combine(dir, exeName)
        ' The script prints each of its arguments on its own line into args.txt in its own folder.
        File.WriteAllText(exe, "#!/bin/sh" & vbLf & "printf '%s\n' ""$@"" > ""$(dirname ""$0"")/args.txt""" & vbLf)
        ' The script needs the execute bit before the service can start it.
        Process.Start("chmod", $"+x ""{exe}""").WaitForExit()
    End Sub

    ''' <summary>The process of the OCP daemon started from this run's folder (found by its command line) and its arguments; Nothing once it has ended.</summary>
    Public Function OcpDaemon() As (Process As Process, Arguments As String())
        Dim exe = Path.Combine(Folder, "Myriad Daemons", "MyriadOCP", "MyriadOCP6d.exe")
        For Each candidate In Process.GetProcesses()
            Try
                ' /proc/<pid>/cmdline holds the arguments separated by NUL characters. Processes
                ' whose file cannot be read with an IOException are skipped.
                Dim commandLine = File.ReadAllText($"/proc/{candidate.Id}/cmdline").Split(ChrW(0))
                ' Only the arguments after the exe path are kept. Empty pieces are dropped,
                ' including the trailing one left by the final NUL.
                If commandLine.Contains(exe) Then Return (candidate, commandLine.SkipWhile(Function(a) a <> exe).Skip(1).Where(Function(a) a <> "").ToArray())
            Catch ex As IOException
            End Try
        Next
        ' Nothing becomes the default tuple, whose Process is Nothing, which is what callers test.
        Return Nothing
    End Function

    ''' <summary>Waits until no OCP daemon of this run is left (Mono cannot wait for a process it did not start).</summary>
    Public Function WaitForOcpDaemonEnd(seconds As Integer) As Boolean
        Dim deadline = Date.UtcNow.AddSeconds(seconds)
        ' Each check rescans every process, at 100 ms intervals.
        While OcpDaemon().Process IsNot Nothing
            If Date.UtcNow > deadline Then Return False
            Threading.Thread.Sleep(100)
        End While
        Return True
    End Function

    Private Shared Sub CopyFiles(fromFolder As String, toFolder As String)
        Directory.CreateDirectory(toFolder)
        ' Only the top-level files are copied.
        For Each file In Directory.GetFiles(fromFolder)
            IO.File.Copy(file, Path.Combine(toFolder, Path.GetFileName(file)))
        Next
    End Sub

    ''' <summary>A part's own build folder (its src/bin/&lt;configuration&gt;), else this test folder.</summary>
    Private Shared Function PartBuildFolder(partFolder As String, exeName As String) As String
        ' The last folder name of the test output is taken as the configuration; for example, a
        ' folder ending in bin/Debug gives Debug.
        Dim testFolder = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        Dim configuration = Path.GetFileName(testFolder)
        Dim dir = New DirectoryInfo(testFolder)
        While dir IsNot Nothing
            ' Every ancestor is tried in turn for <part>/src/bin/<configuration> holding the exe.
            Dim candidate = Path.Combine(dir.FullName, partFolder, "src", "bin", configuration)
            If File.Exists(Path.Combine(candidate, exeName)) Then Return candidate
            dir = dir.Parent
        End While
        ' If no ancestor has it, the files are expected beside the tests.
        Return testFolder
    End Function

    Private Shared Sub WaitForFreePort()
        Dim deadline = Date.UtcNow.AddSeconds(60)
        Do
            Try
                ' Binding loopback on 9180 succeeds only while nothing else holds the port, and
                ' the listener is released at once.
                Dim probe As New TcpListener(Net.IPAddress.Loopback, 9180)
                probe.Start()
                probe.Stop()
                Return
            Catch ex As SocketException When Date.UtcNow < deadline
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    ''' <summary>Stops the service as its host does (SIGTERM runs OnStop) and removes the profile and folders.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _Process.HasExited Then
            ' kill sends SIGTERM so the host runs the service's stop path. The process is only
            ' killed outright if it has not exited within 30 seconds.
            Process.Start("kill", $"-TERM {_Process.Id}").WaitForExit()
            If Not _Process.WaitForExit(30000) Then _Process.Kill()
        End If
        _Process.Dispose()
        Client.Dispose()
        ' Deletion failures are ignored so that cleanup problems do not fail a test.
        Try
            Directory.Delete(ProfileFolder, True)
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class

''' <summary>The service started once for the tests that ask it over HTTP: the profile names a database, and /Database= names another.</summary>
Public Class Part008StartedService
    Inherits Part008ServiceRun

    Public Sub New()
        ' The profile names Part008Initial while /Database= names Part008Opened, so tests can tell
        ' which one each step used.
        MyBase.New(withInitialDatabase:=True, extraArguments:="/Database=Part008Opened")
    End Sub

End Class

''' <summary>
''' Disabling parallelization means no class in this collection runs alongside any other test, not
''' only its own members.
''' </summary>
<CollectionDefinition("Part008 service on port 9180", DisableParallelization:=True)>
Public Class Part008ServiceCollection
End Class

<Collection("Part008 service on port 9180")>
Public Class Part008ManagementServiceTests
    Implements IClassFixture(Of Part008StartedService)

    Private ReadOnly _Service As Part008StartedService

    ''' <summary>
    ''' xUnit passes the same fixture to every test in this class, so the service is started once
    ''' and disposed after the last test.
    ''' </summary>
    Public Sub New(service As Part008StartedService)
        _Service = service
    End Sub

    <Fact>
    Public Sub StartedServiceAnswersGetStatusOverHttp()
        Dim status = _Service.GetJson("Application/GetStatus")

        Assert.Equal("MyriadManagementService6", CStr(status("ApplicationName")))
        ' A healthy status carries an empty FailMessage.
        Assert.Equal("", CStr(status("FailMessage")))
    End Sub

    <Fact>
    Public Sub GetSettingsAndGetProfileNameAnswerFromTheLoadedProfile()
        ' This comes from the profile, where the constructor saved manual task start as off.
        Assert.False(CBool(_Service.GetJson("Application/GetSettings")("EnableManualMyriadTaskStart")))
        Assert.Equal(_Service.ProfileName, CStr(_Service.GetJson("Application/GetProfileName")("Result")))
    End Sub

    <Fact>
    Public Sub StartMyriadTaskIsRefusedWhileManualTaskStartIsOff()
        ' The POST has an empty body; the task reference goes only in the query string.
        Dim response = _Service.Client.PostAsync(Part008ServiceRun.BaseUrl & "MyriadTasks/StartMyriadTask?taskReference=1", New StringContent("")).Result
        Dim result = JObject.Parse(response.Content.ReadAsStringAsync().Result)

        Assert.False(CBool(result("Result")))
        Assert.Equal("Manually starting tasks not enabled on this myriad playout management service", CStr(result("FailMessage")))
    End Sub

    <Fact>
    Public Sub DaemonsAreStartedWithArgumentsBuiltFromTheSettingsAndALaunchKeyEach()
        Dim playout = _Service.DaemonArguments("MyriadPlayout")
        Dim ocp = _Service.DaemonArguments("MyriadOCP")

        ' Argument order: the profile, the profile's InitialDatabase, the station id, and
        ' /LogStart for log playing. OCP gets its station ids joined by commas.
        Assert.Equal({$"/Profile={_Service.ProfileName}", "/Database=Part008Initial", "/StationId=7", "/LogStart"}, playout.Take(4))
        Assert.Equal({$"/Profile={_Service.ProfileName}", "/Database=Part008Initial", "/Stations=3,5"}, ocp.Take(3))
        ' The last argument is 32 lowercase hex digits, and it differs between the two daemons.
        Assert.Matches("^/LaunchValidationKey=[0-9a-f]{32}$", playout.Last())
        Assert.Matches("^/LaunchValidationKey=[0-9a-f]{32}$", ocp.Last())
        Assert.NotEqual(playout.Last(), ocp.Last())
    End Sub

    <Fact>
    Public Sub DatabaseArgumentChoosesTheDatabaseOpenedButNotTheOneDaemonsGet()
        ' The command-line database is the one opened, while the daemons still receive the
        ' profile's InitialDatabase.
        Assert.Contains("Opening myriad database Part008Opened...", _Service.Output)
        Assert.Contains("/Database=Part008Initial", _Service.DaemonArguments("MyriadPlayout"))
    End Sub

End Class

<Collection("Part008 service on port 9180")>
Public Class Part008StartupFailureTests

    <Fact>
    Public Sub StartupEndsWhenNoDatabaseIsNamedAndNoneCanBeFound()
        Using service As New Part008ServiceRun(withInitialDatabase:=False, extraArguments:="")
            ' The wait is up to 30 seconds; a service still running gives Nothing and fails the
            ' next assert.
            Dim exitCode = service.WaitForExit(30)

            Assert.NotNull(exitCode)
            Assert.NotEqual(0, exitCode.Value)
            Assert.Contains("Could not determine which myriad database to open from", service.Output)
            ' An empty result shows that no daemon was started before the service ended.
            Assert.Empty(service.DaemonArguments("MyriadPlayout"))
        End Using
    End Sub

    <Fact>
    Public Sub StartupEndsWhenTheProfilesSettingsFileCannotBeRead()
        ' The truncated XML replaces the saved settings file before the service starts.
        Using service As New Part008ServiceRun(withInitialDatabase:=True, extraArguments:="", settingsFileText:="<serviceSettings><startup>")
            Dim exitCode = service.WaitForExit(30)

            Assert.NotNull(exitCode)
            Assert.NotEqual(0, exitCode.Value)
            Assert.Contains($"Couldnt load settings {service.ProfileName}", service.Output)
        End Using
    End Sub

End Class

''' <summary>Part 008 starting part 003's own program as its OCP daemon, both serving port 9180 under Mono.</summary>
<Collection("Part008 service on port 9180")>
Public Class Part008DaemonShutdownTests

    ''' <summary>
    ''' The OCP daemon serves on the same port as the service, under its own path.
    ''' </summary>
    Public Const OcpApiUrl As String = "http://localhost:9180/BrMyriadOcp/v6/api/"

    ''' <summary>Starts the service with the OCP daemon on and waits until the daemon's API answers beside the service's.</summary>
    Private Shared Function StartWithOcpDaemon() As Part008ServiceRun
        Dim service As New Part008ServiceRun(withInitialDatabase:=True, extraArguments:="", realOcpDaemon:=True)
        Dim deadline = Date.UtcNow.AddSeconds(60)
        ' The daemon's log lines appear in the service's captured output, so this waits for the
        ' line the daemon writes once its API is open.
        While Not service.Output.Contains("API opened at http://+:9180/BrMyriadOcp/v6/") AndAlso Date.UtcNow < deadline AndAlso Not service.HasExited
            Threading.Thread.Sleep(250)
        End While
        Return service
    End Function

    <Fact>
    Public Sub OcpDaemonAnswersRequestShutdownWithItsLaunchKeyAndExits()
        Using service = StartWithOcpDaemon()
            Dim daemon = service.OcpDaemon()
            Assert.NotNull(daemon.Process)
            ' The key is read from the daemon's own command line, as the service passed it.
            Dim key = daemon.Arguments.Single(Function(a) a.StartsWith("/LaunchValidationKey=")).Substring("/LaunchValidationKey=".Length)

            ' RequestShutdown with that key is answered with a true Result.
            Dim answer = JObject.Parse(service.Client.GetStringAsync(OcpApiUrl & "Application/RequestShutdown?validationKey=" & key).Result)

            Assert.True(CBool(answer("Result")))
            ' The daemon's end is detected through /proc, up to 30 seconds.
            Assert.True(service.WaitForOcpDaemonEnd(30))
        End Using
    End Sub

    <Fact>
    Public Sub StoppingTheServiceShutsTheOcpDaemonDownThroughItsShutdownAddress()
        ' No Using block here, so Dispose runs at a known point: right after the daemon is looked
        ' up, even if the lookup throws.
        Dim service = StartWithOcpDaemon()
        Dim daemon As (Process As Process, Arguments As String())
        Dim ocpExe = Path.Combine(service.Folder, "Myriad Daemons", "MyriadOCP", "MyriadOCP6d.exe")
        Try
            daemon = service.OcpDaemon()
        Finally
            service.Dispose()
        End Try

        Assert.NotNull(daemon.Process)
        ' Dispose has already waited for the service to exit, so 5 seconds is enough for the
        ' daemon to be gone.
        Assert.True(service.WaitForOcpDaemonEnd(5))
        ' The daemon's own shutdown ran (a killed daemon writes nothing more) before the service reported it stopped.
        Dim output = service.Output
        ' InRange checks that the daemon's shutdown line lies between the service's "Stopping" and
        ' "Stopped" lines; a missing line gives -1 and breaks the range.
        Assert.InRange(output.IndexOf("[General] Shutdown complete"), output.IndexOf("Stopping " & ocpExe), output.IndexOf("Stopped " & ocpExe))
    End Sub

End Class
