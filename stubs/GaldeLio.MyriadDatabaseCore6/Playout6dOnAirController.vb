' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' station's on-air controller record that part 001's STATION command piece reads. No SQL Server
' runs here and nothing records a controller location, so none is read.
Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>Which location holds a station's on-air control.</summary>
    Public Class OnAirControllerInformation
        Public Property StationId As Integer
        Public Property OnAirControllerLocationId As Integer
        Public Property LocationNetworkName As String = ""
    End Class

    Partial Public Class MyriadDatabase

        ''' <summary>The station's on-air controller; Nothing, since none is recorded here.</summary>
        Public Function ReadOnAirController(stationId As Integer, silentMode As Boolean) As OnAirControllerInformation
            Return Nothing
        End Function

    End Class

End Namespace
