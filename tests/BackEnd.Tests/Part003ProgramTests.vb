Imports Xunit

''' <summary>Part 003's program as the management service starts it, under Mono on the WPF stand-in.</summary>
Public Class Part003ProgramTests

    <Fact>
    Public Sub StartWithoutADatabaseNamedOrSavedEndsBeforeOpeningOne()
        ' A profile of its own, so no OcpSettings.xml from an earlier run names a database.
        Dim run = TestPrograms.Run("MyriadOCP6d.exe", "/Profile=Part003-" & Guid.NewGuid.ToString("N"))

        Assert.Equal(52, run.ExitCode)
        Assert.Contains("No database specified", run.Output)
    End Sub

End Class
