Imports System.IO
Imports Xunit

''' <summary>Part 002, the remote edit server's configuration tool, run as its own program.</summary>
Public Class Part002RemoteConfigTests

    ''' <summary>
    ''' The recorded netsh commands must match in this order: both URL reservations and both
    ''' firewall rule names are deleted for port 6950 before the http reservation and the one
    ''' current rule are added.
    ''' </summary>
    <Fact>
    Public Sub SilentHttpRunHandsNetshTheReservationAndFirewallCommandsForThePort()
        Dim run = TestPrograms.Run("MyriadRES6Config.exe", "/silent /UseHttp /addwebcontrolport=6950")

        Assert.Equal(0, run.ExitCode)
        Assert.Equal({
            "http delete urlacl url=http://+:6950/",
            "http delete urlacl url=https://+:6950/",
            "http add urlacl url=http://+:6950/ user=Everyone",
            "advfirewall firewall delete rule name=Myriad Remote Edit v5 Anywhere Data Connection dir=in protocol=TCP localport=6950",
            "advfirewall firewall delete rule name=Myriad Remote Edit Anywhere Data Connection dir=in protocol=TCP localport=6950",
            "advfirewall firewall add rule name=Myriad Remote Edit Anywhere Data Connection dir=in action=allow protocol=TCP localport=6950"
        }, run.NetshCommands)
    End Sub

    <Fact>
    Public Sub ARequiredNetshStepThatFailsEndsTheRunWithNetshsExitCode()
        ' netsh refuses the URL reservation (as it does without administrator rights) and does the other steps.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "backend-tests-" & Guid.NewGuid.ToString("N"))).FullName
        ' The shell script exits 1 only when its arguments contain "add urlacl" and exits 0
        ' otherwise, so the reservation step alone fails.
        File.WriteAllText(Path.Combine(folder, "netsh"), "#!/bin/sh" & vbLf & "case ""$*"" in *""add urlacl""*) exit 1;; esac" & vbLf)
        ' Without the execute bit the script could not be run through PATH.
        Process.Start("chmod", "+x """ & Path.Combine(folder, "netsh") & """").WaitForExit()
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MyriadRES6Config.exe") & """ /silent /UseHttp /addwebcontrolport=6950") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' Putting the folder first in PATH makes the program find this script before any other
        ' netsh.
        info.EnvironmentVariables("PATH") = folder & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")

        Using p = Process.Start(info)
            ' Output is read to the end before WaitForExit, so a full redirected output buffer
            ' cannot stall the child.
            Assert.Contains("Failed", p.StandardOutput.ReadToEnd())
            p.WaitForExit()
            ' The expected 1 is the script's own exit code.
            Assert.Equal(1, p.ExitCode)
        End Using
    End Sub

End Class
