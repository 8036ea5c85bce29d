' The command processor's station open and close, which its STATION piece (Processor.StationCommands) calls by
' these names and no file of this part declares: they hand over to the Application's own
' OpenStationAsync / CloseStationAsync (the engine the Application uses, silent as the command line
' says; closing for a command).
Namespace Commands
Partial Public Class Processor

    Private Function OpenStationAsync(station As StationInfo) As Task(Of Boolean)
        Return My.Application.OpenStationAsync(station, My.Application.MediaEngine, My.Application.CmdLineSilent)
    End Function

    Private Async Function CloseStationAsync(stationId As Integer) As Task(Of Boolean)
        Dim station As ActiveStationInfo = Nothing
        If Not My.Application.ActiveStations.TryGetValue(stationId, station) Then Return False
        Return Await My.Application.CloseStationAsync(station, Application.CloseStationReasonEnum.Command, False)
    End Function

End Class
End Namespace
