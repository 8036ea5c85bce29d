' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the OCP
' location a station's now-playing outputs run at, as a station's data is written in the database
' (kept in memory; ReadOCPLocationAsync, which part 005's hub reads it with, reads it back).
Namespace GaldeLio.MyriadDatabaseCore6.OCP

    Partial Public Class OcpStorage

        ''' <summary>Records the OCP location the station is registered with (0: none).</summary>
        Public Function WriteOCPLocationAsync(stationId As Integer, locationId As Integer) As Task(Of Boolean)
            _OcpLocations(stationId) = locationId
            Return Task.FromResult(True)
        End Function

    End Class

End Namespace
