' Hub methods that let a SignalR client seek, duck or change the volume of media players at the
' playout location its session is connected to. Each method looks up the caller's remote
' connection by SignalR connection id and marks it as recently active. It then checks in turn that
' a playout client exists, that it is connected and that it exposes remote media players,
' returning a failed BooleanResult with a resource message at the first check that fails. Only
' after these checks does it index the players collection with the caller's player reference.
' Exceptions become failed results instead of reaching the client.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.Libraries.NCrontab
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPublicData.Core
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.DVR
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "PlayoutRemote"

    Public Async Function SeekPercentAsync(playerReference As Integer, seekPercentage As Double, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IPlayoutManager.SeekPercentAsync
        Try
            ' A lookup failure, or a Nothing result that makes the next line throw, ends up in the
            ' outer Catch.
            Dim sessionRemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            ' Stamped before any check, so a rejected request still counts as activity on the
            ' session.
            sessionRemoteConnection.UpdateMessageReceivedDate()
            If sessionRemoteConnection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            With sessionRemoteConnection.PlayoutRemoteManagerClient
                If Not .IsConnected Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                ' The null-conditional covers both a missing MediaEngineRemote and one whose
                ' RemoteMediaPlayers is Nothing.
                If .MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
                ' Errors from the player lookup or the seek itself are returned as a failed result
                ' without the debug report that the outer Catch makes.
                Try
                    Return New BooleanResult(Await .MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).SeekPercentAsync(seekPercentage, actionSource))
                Catch ex As Exception
                    Return New BooleanResult(False, ex)
                End Try
            End With

        Catch ex As Exception
            ' The same connection-not-found text is reported whatever the exception's cause.
            ___BRDebug.ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function

    Public Async Function SetPlayersAreDucked(isDucked As Boolean, duckScaleFactor As Double) As Task(Of BooleanResult) Implements IPlayoutManager.SetPlayersAreDucked
        Try
            Dim sessionRemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            sessionRemoteConnection.UpdateMessageReceivedDate()
            If sessionRemoteConnection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            With sessionRemoteConnection.PlayoutRemoteManagerClient
                If Not .IsConnected Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                If .MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
                ' A zero or negative factor falls back to the configured ducked volume. That
                ' setting is a percent, so it is divided by 100 to become a fraction. For example,
                ' a setting of 30 gives 0.3.
                If duckScaleFactor <= 0 Then
                    duckScaleFactor = .MyriadDatabaseSettings.PlayerVolumes.GetDuckedVolumeAsPercent / 100.0F
                End If

                ' The engine takes a percent, so the fraction is scaled back up: a caller's 0.5
                ' becomes 50, and the default path turns 0.3 back into 30. The engine's own
                ' BooleanResult is returned unchanged.
                Return Await .MediaEngineRemote.SetPlayersDuckedAsync(isDucked, duckScaleFactor * 100)
            End With

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function

    Public Async Function SetPlayerIsDuckedAsync(playerReference As Integer, isDucked As Boolean, duckScaleFactor As Double) As Task(Of BooleanResult) Implements IPlayoutManager.SetPlayerIsDuckedAsync
        ' Awaiting a completed task satisfies the Async modifier. The rest of the method runs
        ' synchronously.
        Await Task.CompletedTask
        Try
            Dim sessionRemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            sessionRemoteConnection.UpdateMessageReceivedDate()
            If sessionRemoteConnection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            With sessionRemoteConnection.PlayoutRemoteManagerClient
                If Not .IsConnected Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                If .MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
                ' Unlike SetPlayersAreDucked, this method neither replaces a zero or negative
                ' factor with the default nor multiplies by 100. The value is stored on the player
                ' exactly as given. The factor is assigned before the ducked flag.
                .MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).DuckedVolumeScaleFactor = duckScaleFactor
                .MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).PlayerIsDucked = isDucked
                ' Success is reported as soon as both properties are assigned. No confirmation is
                ' requested from the media engine.
                Return New BooleanResult(True)
            End With

        Catch ex As Exception
            ' Any failure, including a bad player reference, is logged here under the
            ' connection-not-found text.
            ___BRDebug.ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function

    Public Async Function SetCurrentVolumeAsync(playerReference As Integer, newVolume As Single) As Task(Of BooleanResult) Implements IPlayoutManager.SetCurrentVolumeAsync
        ' As in SetPlayerIsDuckedAsync, this await only satisfies the Async modifier.
        Await Task.CompletedTask
        Try
            Dim sessionRemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            sessionRemoteConnection.UpdateMessageReceivedDate()
            If sessionRemoteConnection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            With sessionRemoteConnection.PlayoutRemoteManagerClient
                If Not .IsConnected Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                If .MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
                ' The new volume is assigned without any range check at this level. An invalid
                ' player reference throws, and the outer Catch turns that into a failed result.
                .MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).CurrentVolume = newVolume
                Return New BooleanResult(True)
            End With

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function

#End Region


End Class
