Imports System.IO
Imports Xunit

' The parts keep process-wide state (engines, API key lists, the WPF application), so test classes run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts a part's program from the test output folder, as its users would, with a netsh
''' stand-in first on PATH that records each command it is handed.</summary>
Public Module TestPrograms

    Public Class ProgramRun
        Public Property ExitCode As Integer
        Public Property Output As String
        Public Property NetshCommands As String()
    End Class

    Public Function Run(exeName As String, arguments As String) As ProgramRun
        Dim folder = Path.Combine(Path.GetTempPath(), "backend-tests-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim log = Path.Combine(folder, "netsh.log")
        Dim netsh = Path.Combine(folder, "netsh")
        File.WriteAllText(netsh, "#!/bin/sh" & vbLf & "echo ""$*"" >> """ & log & """" & vbLf)
        Process.Start("chmod", "+x """ & netsh & """").WaitForExit()

        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exeName)
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        info.EnvironmentVariables("PATH") = folder & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return New ProgramRun With {
                .ExitCode = p.ExitCode, .Output = output,
                .NetshCommands = If(File.Exists(log), File.ReadAllLines(log), New String() {})}
        End Using
    End Function

    ''' <summary>An application domain of its own for a part's program (WPF allows one Application per domain).</summary>
    Public Function NewDomain(name As String) As AppDomain
        Return AppDomain.CreateDomain(name & Guid.NewGuid.ToString("N"), Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
    End Function

    ''' <summary>A test host made inside the domain, used from the test's.</summary>
    Public Function Make(Of T)(domain As AppDomain) As T
        Return DirectCast(domain.CreateInstanceAndUnwrap(GetType(T).Assembly.FullName, GetType(T).FullName), T)
    End Function

    ''' <summary>A port of 127.0.0.1 that nothing listens on just now.</summary>
    Public Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

End Module
