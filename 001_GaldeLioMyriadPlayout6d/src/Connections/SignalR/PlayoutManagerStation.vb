' The hub's station change, which its ChangeStation (PlayoutManager.StationChangeAndEngineStartEvents) calls by this name and no file
' of this part declares: it hands over to the Application's own station choice for a remote call,
' forcing the station asked for (silently: a hub call has no one to prompt).
Namespace Connections.SignalR
    Partial Public Class PlayoutManager

        Private Function OpenStation(stationId As Integer) As Task(Of Boolean)
            Return My.Application.PromptOpenStationAsync(Application.LoginReasonEnum.RemoveSvcCall, stationId, True)
        End Function

    End Class
End Namespace
