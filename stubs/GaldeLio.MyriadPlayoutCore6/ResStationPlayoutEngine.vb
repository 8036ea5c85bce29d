' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' playout program's media engine as the playout manager client reaches it over the playout's hub:
' its players (as many as the playout has), its settings and instance, and actions on all players,
' each sent to the hub by the name of its member.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports Microsoft.AspNet.SignalR.Client

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR

    Partial Public Class MediaEngineRemote

        ''' <summary>The playout hub the engine's actions go to.</summary>
        Public Property Hub As IHubProxy
        Public Property InstanceGuid As Guid
        Public Property MediaEngineSettings As MediaEngineSettings

        ''' <summary>Reads the playout's engine through its hub: its players, settings and instance.</summary>
        Public Async Function ReadFromHubAsync(hub As IHubProxy) As Task
            Me.Hub = hub
            Dim count = Await hub.Invoke(Of IntegerResult)("GetNumberPlayers")
            RemoteMediaPlayers.Players.Clear()
            For reference = 1 To If(count Is Nothing OrElse Not count.Success, 0, count.Result)
                RemoteMediaPlayers.Players(reference) = New MediaPlayerRemote With {.Hub = hub, .Reference = reference}
            Next
            MediaEngineSettings = (Await hub.Invoke(Of ObjectResult(Of MediaEngineSettings))("GetMediaEngineSettings"))?.Result
            Dim instance = Await hub.Invoke(Of ObjectResult(Of Guid))("GetMediaEngineInstanceGuid")
            If instance IsNot Nothing AndAlso instance.Success Then InstanceGuid = instance.Result
        End Function

        Private Async Function SendAsync(method As String, ParamArray args As Object()) As Task(Of BooleanResult)
            If Hub Is Nothing Then Return New BooleanResult(False, "Not connected to the playout")
            Return Await Hub.Invoke(Of BooleanResult)(method, args)
        End Function

        Public Function MuteAllPlayersAsync(fadeDuration As TimeSpan) As Task(Of BooleanResult)
            Return SendAsync("MuteAllPlayersAsync", fadeDuration)
        End Function

        Public Function UnMuteAllPlayersAsync(fadeDuration As TimeSpan) As Task(Of BooleanResult)
            Return SendAsync("UnMuteAllPlayersAsync", fadeDuration)
        End Function

        Public Function SetPlayersDuckedAsync(isDucked As Boolean, duckScaleFactor As Double) As Task(Of BooleanResult)
            Return SendAsync("SetPlayersAreDucked", isDucked, duckScaleFactor)
        End Function

    End Class

End Namespace
