' Hub methods that pass a remote client's cue, re-cue and play requests to a media player at a
' playout location, plus one that reads multi-station voice-track split stations from the
' database. Each method finds the caller's RemoteConnection by its SignalR connection id and
' refreshes its last-message date. The playout methods then check the playout client chain and
' await the call on the numbered player. Failures are returned as BooleanResult or ObjectResult
' values and are not thrown back to the client.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging


Partial Public Class ConnectionSr
Inherits Hub(Of ICallbackSr)
Implements IPlayoutManager, IVoiceTracksSr


    ''' <summary>
    ''' Cues newMediaItem in the player numbered playerReference and returns that player's Boolean
    ''' response. A rejected request returns False with a resource message explaining why.
    ''' </summary>
    Public Async Function CueItemAsync(playerReference As Integer, newMediaItem As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IPlayoutManager.CueItemAsync

        Try


            ' The lookup is keyed by the SignalR connection id. If it yields Nothing, the next
            ' member call throws, and the outer catch reports it as a missing connection.
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With remoteConnection

                ' The date is refreshed before the guards run, so a request that is turned away
                ' still counts as activity on this connection.
                .UpdateMessageReceivedDate()

                Dim playoutRemoteManagerClient = remoteConnection.PlayoutRemoteManagerClient

                ' The guards run in this order: no client, then client disconnected, then no media
                ' engine or player list. The ?. lets a missing MediaEngineRemote fall into the
                ' third guard instead of throwing.
                If playoutRemoteManagerClient Is Nothing Then _
                    Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

                If Not playoutRemoteManagerClient.IsConnected Then _
                    Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

                If playoutRemoteManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then _
                    Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

                Try

                    ' Players.Item(playerReference) throws if no player has that reference. The
                    ' inner catch turns that into a failed result, so nothing is logged for it.
                    Dim response = Await playoutRemoteManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players.Item(playerReference).CueItemAsync(newMediaItem, params)
                    ' The log entry is written only after the player call has returned. The
                    ' player's Boolean response is formatted into the message beside the player
                    ' reference.
                    .AddToLog(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.CueItemInPlayerValueSuccessText, playerReference, response), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

                    Return New BooleanResult(response)

                Catch ex As Exception
                    ' Player-side exceptions go back to the caller inside the result. Only the
                    ' outer catch goes through ReportError.
                    Return New BooleanResult(False, ex)
                End Try


            End With

        Catch ex As Exception
            ' The outer catch reports the connection-lookup message for any exception that reaches
            ' it, including one thrown by UpdateMessageReceivedDate.
            ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try

    End Function

    ''' <summary>
    ''' Works the same way as CueItemAsync but re-cues the player's current item. actionSource is
    ''' passed through unchanged to the player.
    ''' </summary>
    Public Async Function ReCueAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IPlayoutManager.ReCueAsync

        Try


            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With remoteConnection

                .UpdateMessageReceivedDate()

                Dim playoutRemoteManagerClient = remoteConnection.PlayoutRemoteManagerClient

                If playoutRemoteManagerClient Is Nothing Then _
                    Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

                If Not playoutRemoteManagerClient.IsConnected Then _
                    Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

                If playoutRemoteManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then _
                    Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

                Try

                    Dim response = Await playoutRemoteManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players.Item(playerReference).ReCueAsync(actionSource)
                    ' As with cueing, the log entry is written only after a successful await, and
                    ' the response value is included in it.
                    .AddToLog(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ReCuePlayerValueSuccessText, playerReference, response), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

                    Return New BooleanResult(response)

                Catch ex As Exception
                    Return New BooleanResult(False, ex)
                End Try


            End With

        Catch ex As Exception
            ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try

    End Function

    ''' <summary>
    ''' Runs no playout checks, because the query goes to the connection's Myriad database. The
    ''' database call's result object is returned as it is.
    ''' </summary>
    Public Async Function ReadMultiStationVtEnabledSplitStations(externalReference As String) As Task(Of ObjectResult(Of List(Of StationInfo))) Implements IVoiceTracksSr.ReadMultiStationVtEnabledSplitStations

        Try

            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            Return Await remoteConnection.MyriadDatabase.ReadMultiStationVtEnabledSplitStationsAsync(externalReference)

        Catch ex As Exception
            ' The string ReportError returns becomes the result's error message. The literal text
            ' here stands where the other methods use a resource string.
            Dim errorMessage As String = ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of StationInfo))(errorMessage, ex)
        End Try

    End Function

    ''' <summary>
    ''' Starts newMediaItem playing in the numbered player. It follows the same lookup, guard, await
    ''' and log order as CueItemAsync.
    ''' </summary>
    Public Async Function PlayItemAsync(playerReference As Integer, newMediaItem As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IPlayoutManager.PlayItemAsync

        Try


            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With remoteConnection

                .UpdateMessageReceivedDate()

                Dim playoutRemoteManagerClient = remoteConnection.PlayoutRemoteManagerClient

                If playoutRemoteManagerClient Is Nothing Then _
                    Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

                If Not playoutRemoteManagerClient.IsConnected Then _
                    Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

                If playoutRemoteManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then _
                    Return New BooleanResult(False, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

                Try

                    ' An out-of-range playerReference or a player-side failure ends in the inner
                    ' catch below and returns False with the exception.
                    Dim response = Await playoutRemoteManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players.Item(playerReference).PlayItemAsync(newMediaItem, params)
                    .AddToLog(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.PlayItemInPlayerValueSuccessText, playerReference, response), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

                    Return New BooleanResult(response)

                Catch ex As Exception
                    Return New BooleanResult(False, ex)
                End Try


            End With

        Catch ex As Exception
            ' Only exceptions raised outside the inner try, such as a failed connection lookup,
            ' reach this handler.
            ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try

    End Function


End Class
