' Stand-in for the maker's GaldeLio.MyriadCore6 library, which no registry serves: the names of the
' SignalR groups part 001's hub PlayoutManager puts its callers in (a station's events, its media
' engine's events, its split players), made from the station id.
Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Class SharedFn

        Public Shared Function GetStationGroupName(stationId As Integer) As String
            Return $"Station{stationId}"
        End Function

        Public Shared Function GetMediaEngineGroupName(stationId As Integer, rapidPositionUpdates As Boolean) As String
            Return $"MediaEngine{stationId}" & If(rapidPositionUpdates, "Rapid", "")
        End Function

        Public Shared Function GetSplitPlayerGroupName(stationId As Integer) As String
            Return $"SplitPlayer{stationId}"
        End Function

    End Class

End Namespace
