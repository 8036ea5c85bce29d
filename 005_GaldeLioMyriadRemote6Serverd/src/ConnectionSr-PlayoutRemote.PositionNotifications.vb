' Relays per-player commands from a SignalR client to the media players of the playout location
' that the caller's connection has opened. Each hub method finds the caller's connection by its
' SignalR connection id and marks it as having received a message. It then checks in turn that a
' playout client exists, that it is connected and that its media engine exposes remote players,
' and returns a failed BooleanResult with a resource message at the first check that fails. Only
' after all three checks pass does it address the player chosen by playerReference. Failures of
' the player call become a failed result carrying the exception, while errors thrown earlier are
' also reported through the debug helper.
Imports GaldeLio.Localisation.Providers

Imports Microsoft.AspNet.SignalR

Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Events
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources

Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR.ResultTypes
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.SmoothStream6

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "IPlayoutManager Interface"

#Region "Positions"

    ''' <summary>
    ''' Forwards the position notification to the chosen player and wraps the player's Boolean reply
    ''' in a BooleanResult.
    ''' </summary>
    Public Async Function AddPositionNotificationAsync(playerReference As Integer, position As AudioPlayer.PositionNotification) As Task(Of BooleanResult) Implements IPlayoutManager.AddPositionNotificationAsync
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "AddPositionNotificationAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3583)

        Try
            ' The current call's SignalR connection id is the key for the caller's session; if the
            ' lookup yields Nothing, the next line throws and the outer Catch turns that into a
            ' reported failure.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' The three guards run in this order so that each later one can dereference what the
            ' earlier one checked; for example, an unopened connection gets the "not opened" text
            ' rather than the "not connected" one.
            If connection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            Dim playoutClient As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
            If Not playoutClient.IsConnected Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

            ' The null-conditional sends a missing MediaEngineRemote and a missing
            ' RemoteMediaPlayers collection to the same media-engine message.
            If playoutClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

            ' This inner Try catches failures of the player lookup and the remote call, such as an
            ' out-of-range playerReference, so they come back as a failed result without being
            ' reported as a connection error.
            Try
                Dim result = Await playoutClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).AddPositionNotificationAsync(position)
                Return New BooleanResult(result)

            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try

        Catch ex As Exception
            ' Reached only for errors raised before the player call, including a failed connection
            ' lookup, which is why the connection error text is used.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)

        Finally
            ' Finally runs on every path, including the early guard returns, so each traced entry
            ' is paired with an exit.
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "AddPositionNotificationAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3616)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same checks as adding a notification; notifyReference and userData go to the player
    ''' unchanged to identify the notification it should drop.
    ''' </summary>
    Public Async Function RemovePositionNotificationAsync(playerReference As Integer, notifyReference As Long, userData As Long) As Task(Of BooleanResult) Implements IPlayoutManager.RemovePositionNotificationAsync
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "RemovePositionNotificationAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3621)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            Dim playoutClient As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
            If Not playoutClient.IsConnected Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

            If playoutClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

            Try
                Dim result = Await playoutClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).RemovePositionNotificationAsync(notifyReference, userData)
                Return New BooleanResult(result)

            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)

        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "RemovePositionNotificationAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3654)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Unlike the other methods, this sets a player property directly instead of awaiting a remote
    ''' call, and it reports success as soon as the assignment returns.
    ''' </summary>
    Public Async Function SetPreviewModeAsync(playerReference As Integer, newPreviewMode As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.SetPreviewModeAsync
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "SetPreviewModeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3659)

        ' Task.CompletedTask is already finished, so this await continues at once and the method
        ' runs through to its result without yielding.
        Await Task.CompletedTask
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            Dim playoutClient As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
            If Not playoutClient.IsConnected Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

            If playoutClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

            ' There is no inner Try here, so an invalid playerReference or a failing setter
            ' reaches the outer Catch and is reported with the connection error text.
            playoutClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).PreviewMode = newPreviewMode
            Return New BooleanResult(True)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)

        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "SetPreviewModeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3691)
        End Try
    End Function

    ''' <summary>
    ''' Asks the chosen player to finish its active loop, passing jumpToLoopEnd through untouched;
    ''' the player's Boolean reply becomes the result.
    ''' </summary>
    Public Async Function CompleteActiveLoopAsync(playerReference As Integer, jumpToLoopEnd As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.CompleteActiveLoopAsync
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "CompleteActiveLoopAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3696)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            Dim playoutClient As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
            If Not playoutClient.IsConnected Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

            If playoutClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

            Try
                Dim result = Await playoutClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).CompleteActiveLoopAsync(jumpToLoopEnd)
                Return New BooleanResult(result)

            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)

        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "CompleteActiveLoopAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3724)
        End Try
    End Function

#End Region

End Class
