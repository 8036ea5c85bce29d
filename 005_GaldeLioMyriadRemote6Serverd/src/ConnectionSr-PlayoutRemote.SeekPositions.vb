' Exposes SignalR hub calls that let a remote client seek a media player at the playout location,
' plus one call that places an AI voice link in a station's playout log. Each call first finds the
' caller's RemoteConnection from the SignalR connection id and refreshes its last-message date.
' The three seek calls then check that the playout manager client exists, is connected and has
' remote media players, returning a false BooleanResult with a separate resource message for each
' failed check. When the checks pass, the request goes to the indexed player and its boolean is
' wrapped in the result. Exceptions become failed results instead of reaching the client, and a
' Finally block closes the debug trace on every exit path.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Domain
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Security
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of Core.ICallbackSr)

#Region "Position"


    ''' <summary>
    ''' Passes newPosition and actionSource unchanged to
    ''' Players(playerReference).SeekActualPositionAsync. For example, playerReference 2 with
    ''' 00:01:30 reaches Players(2) as 00:01:30, and that player's True or False becomes the
    ''' BooleanResult.
    ''' </summary>
    Public Async Function SeekActualPositionAsync(playerReference As Integer, newPosition As TimeSpan, actionSource As MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Common6.BooleanResult) Implements Core.IConnectionSr.SeekActualPositionAsync

        ___BRDebug.EnterMethod2(DebugMode.Method, "", "SeekActualPositionAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 2854)

        '***** validation and set-up
        Try
            Dim currentConnection As RemoteConnection =
                RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            ' The date is refreshed before any check, so a call that is later rejected still
            ' counts as a received message for this connection.
            currentConnection.UpdateMessageReceivedDate()
            If currentConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return _
                    New Common6.BooleanResult(
                        False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            Dim playoutRemoteManagerClient As PlayoutManagerClient = currentConnection.PlayoutRemoteManagerClient
            ' A client object can exist but still be disconnected, so having a client alone does
            ' not clear this check.
            If Not playoutRemoteManagerClient.IsConnected Then
                Return _
                    New Common6.BooleanResult(
                        False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

            End If

            ' The null-conditional operator makes this one test cover both a missing
            ' MediaEngineRemote and missing RemoteMediaPlayers.
            If playoutRemoteManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
                Return _
                    New Common6.BooleanResult(
                        False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
            End If

            '***** call the method using the remote object
            Try
                ' An unknown playerReference or a failure inside the remote seek throws here. The
                ' inner Catch returns it as a failed result without the ReportError call that the
                ' outer handler makes.
                Dim result As Boolean = Await playoutRemoteManagerClient.MediaEngineRemote.RemoteMediaPlayers.
                    Players(playerReference).SeekActualPositionAsync(newPosition, actionSource)

                Return New Common6.BooleanResult(result)

            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try

        Catch ex As Exception
            ' Reached by exceptions from the connection lookup or the checks above. The failure is
            ' reported through the debug helper and also returned to the client.
            Call ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New Common6.BooleanResult(False, ex)
        Finally
            ' Runs after every Return, including the early ones, so each EnterMethod2 trace is
            ' closed.
            Call ___BRDebug.ExitMethod2(DebugMode.Method, "", "SeekActualPositionAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 2887)
        End Try

    End Function

    ''' <summary>
    ''' Checks the station's feature flag and then asks that station's playout log to place the
    ''' voice link. It returns either a failure result or the placed items.
    ''' </summary>
    Public Async Function AutoPlaceAiVoiceLink(stationId As Integer, logItem As LogItem, item As AiVoiceLinkItem, relatedItems As List(Of LogItem)) As Task(Of Core.IVoiceTracksSr.AutoPlaceAiVoiceLinkResult) Implements IVoiceTracksSr.AutoPlaceAiVoiceLink
        ___BRDebug.EnterMethod2(DebugMode.Method, "stationId" & stationId, "AutoPlaceAiVoiceLink", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-VoiceTracks.vb", 631)
        Try
            Dim currentConnection As RemoteConnection =
                RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            currentConnection.UpdateMessageReceivedDate()

            ' A negative stationId means the connection's own station. For example, -1 becomes
            ' currentConnection.StationId, while 0 and positive ids are used as given.
            If stationId < 0 Then
                stationId = currentConnection.StationId
            End If

            ' The feature check runs against the resolved stationId, so a negative input is
            ' checked for the connection's station.
            Dim hasFeature As Boolean = Await currentConnection.MyriadDatabase.IsStationFeatureEnabledAsync(stationId, MyriadDatabaseCore6.Stations.EnablerCodeFeaturesFlags.VoiceTracksScheduleAiVoiceLink)
            If Not hasFeature Then
                Call ___BRDebug.Append("Does not have Schedule AI Voice Link feature", DebugMode.Method, DebugIndent.None)
                ' Returns a fixed message instead of a resource string, and the log is not
                ' touched.
                Return New Core.IVoiceTracksSr.AutoPlaceAiVoiceLinkResult() With
                {.FailMessage = "This station is not enabled for AI Voice Links"}
            End If

            Dim result As MyriadDatabaseCore6.MyriadLog.AiVoiceLinkResult =
                    Me.GetPlayoutLog(stationId).AutoPlaceAiVoiceLink(logItem, item, relatedItems)

            ' A missing result and a False result both take this path. The log's result object is
            ' handed to the response constructor so it can build the failure.
            If result Is Nothing OrElse result.Result = False Then
                Return New Core.IVoiceTracksSr.AutoPlaceAiVoiceLinkResult(result)
            End If

            ' On success the same logItem, item and relatedItems references are returned. The
            ' client receives whatever state the log call left on them.
            Return New Core.IVoiceTracksSr.AutoPlaceAiVoiceLinkResult() With
                {.AiVoiceLinkItem = item, .LogItem = logItem, .RelatedItems = relatedItems}
        Catch ex As Exception
            Call ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' Any exception from the lookup, the feature check or the log call ends here as a
            ' failed result.
            Return New Core.IVoiceTracksSr.AutoPlaceAiVoiceLinkResult(ex)
        Finally
            Call ___BRDebug.ExitMethod2(DebugMode.Method, "", "AutoPlaceAiVoiceLink", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-VoiceTracks.vb", 662)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same checks as the position seek. seekPercentage is not range-checked here and goes
    ''' to the player unchanged, so 50.0 arrives as 50.0.
    ''' </summary>
    Public Async Function SeekActualPercentAsync(playerReference As Integer, seekPercentage As Double, actionSource As MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Common6.BooleanResult) Implements Core.IConnectionSr.SeekActualPercentAsync

        ___BRDebug.EnterMethod2(DebugMode.Method, "", "SeekActualPercentAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 2892)

        '***** validation and set-up
        Try
            Dim currentConnection As RemoteConnection =
                RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            currentConnection.UpdateMessageReceivedDate()
            If currentConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return _
                    New Common6.BooleanResult(
                        False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            Dim playoutRemoteManagerClient As PlayoutManagerClient = currentConnection.PlayoutRemoteManagerClient
            If Not playoutRemoteManagerClient.IsConnected Then
                Return _
                    New Common6.BooleanResult(
                        False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

            End If

            If playoutRemoteManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
                Return _
                    New Common6.BooleanResult(
                        False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
            End If

            '***** call the method using the remote object
            Try
                ' Player lookup or seek errors are caught by the inner handler just below and
                ' returned without a ReportError call.
                Dim result As Boolean = Await playoutRemoteManagerClient.MediaEngineRemote.RemoteMediaPlayers.
                    Players(playerReference).SeekActualPercentAsync(seekPercentage, actionSource)

                Return New Common6.BooleanResult(result)

            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try

        Catch ex As Exception
            Call ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New Common6.BooleanResult(False, ex)
        Finally
            Call ___BRDebug.ExitMethod2(DebugMode.Method, "", "SeekActualPercentAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 2925)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same checks and error handling as the other two seeks, but calls the player's
    ''' SeekPositionAsync instead of its actual-position variant. newPosition is passed through
    ''' unchanged.
    ''' </summary>
    Public Async Function SeekPositionAsync(playerReference As Integer, newPosition As TimeSpan, actionSource As MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of Common6.BooleanResult) Implements Core.IConnectionSr.SeekPositionAsync

        ___BRDebug.EnterMethod2(DebugMode.Method, "", "SeekPositionAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 2930)

        '***** validation and set-up
        Try
            Dim currentConnection As RemoteConnection =
                RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            currentConnection.UpdateMessageReceivedDate()
            If currentConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return _
                    New Common6.BooleanResult(
                        False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            Dim playoutRemoteManagerClient As PlayoutManagerClient = currentConnection.PlayoutRemoteManagerClient
            If Not playoutRemoteManagerClient.IsConnected Then
                Return _
                    New Common6.BooleanResult(
                        False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

            End If

            If playoutRemoteManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
                Return _
                    New Common6.BooleanResult(
                        False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
            End If

            '***** call the method using the remote object
            Try
                ' Only the player's own boolean decides the reported success.
                Dim result As Boolean = Await playoutRemoteManagerClient.MediaEngineRemote.RemoteMediaPlayers.
                    Players(playerReference).SeekPositionAsync(newPosition, actionSource)

                Return New Common6.BooleanResult(result)

            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try

        Catch ex As Exception
            Call ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New Common6.BooleanResult(False, ex)
        Finally
            ' The Finally block closes the trace for every path, including early rejections and
            ' caught exceptions.
            Call ___BRDebug.ExitMethod2(DebugMode.Method, "", "SeekPositionAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 2963)
        End Try

    End Function

#End Region

End Class
