' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' research engine's station and loading, and a station's enabler code on its view, as the remote
' edit server (part 005) uses them. There is no research data here: loading finds nothing.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class StationInfo
        Public Property EnablerCodeInfo As Stations.StationEnablerCodeInfo
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Research

    Partial Public Class ResearchEngine

        ''' <summary>The station the research is for.</summary>
        Public Property StationInfo As StationInfo

        ''' <summary>The research station's id, or 0 when none is set.</summary>
        Public Function GetStationId() As Integer
            Return If(StationInfo?.StationId, 0)
        End Function

        ''' <summary>Loads the station's research information: there is none here.</summary>
        Public Function LoadInformationAsync() As Task
            Return Task.CompletedTask
        End Function

    End Class

End Namespace
