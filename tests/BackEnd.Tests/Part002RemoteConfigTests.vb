Imports System.IO
Imports Xunit

''' <summary>Part 002, the remote edit server's configuration tool, run as its own program.</summary>
Public Class Part002RemoteConfigTests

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

End Class
