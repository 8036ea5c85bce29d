' Provides the SignalR hub methods that let a remote client drive media players at a playout
' location: cue a media list, clear a list, play the next list item and seek to an item. Each
' method finds the caller's remote connection record from the SignalR connection id and refreshes
' its last-message time. It then checks three preconditions in order: a playout client exists, it
' is connected, and its media engine exposes a player collection. At the first one missing, it
' returns a failed BooleanResult with a resource message. Only then does it forward the call to
' the player chosen by playerReference, log the outcome and wrap it in a BooleanResult.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "List/Cue"
    ''' <summary>
    '''     Cues a Media List in a player
    ''' </summary>
    ''' <remarks>
    '''     The applicable player reference is normally based on a one-based index of players on the application to which
    '''     they are connected
    ''' </remarks>
    Public Async Function CueListAsync(playerReference As Integer, mediaList As MediaList, params As MediaPlayerBase.ItemParams) _
        As Task(Of BooleanResult) Implements IRemoteMediaPlayerSr.CueListAsync
        ' Two nested Try blocks separate failures: the outer one covers the connection lookup and
        ' the precondition checks and reports them, while the inner one covers only the forwarded
        ' player call.
        Try
            ' Context.ConnectionId is the SignalR id of the calling client; the lookup maps it to
            ' the per-session remote connection state that every method in this file works
            ' through.
            Dim lRemote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With lRemote
                ' Refreshing the received date before any check means a call that then fails its
                ' preconditions still counts as activity on the session.
                .UpdateMessageReceivedDate()
                ' The checks run in this order because each one dereferences what the previous one
                ' confirmed; the null-conditional on MediaEngineRemote turns a missing engine into
                ' the same failure as a missing player collection.
                If .PlayoutRemoteManagerClient Is Nothing Then _
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

                Dim lRemoteClient = .PlayoutRemoteManagerClient

                If Not lRemoteClient.IsConnected _
                    Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                If lRemoteClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing _
                    Then Return _
                        New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
                Try

                    ' Players is indexed with playerReference exactly as received, without a range
                    ' check here, so any exception from the indexer or the cue call ends up in the
                    ' inner Catch.
                    Dim lSuccess = Await lRemoteClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).CueListAsync(mediaList, params)

                    ' The log line includes the flag the player returned, so a False outcome is
                    ' logged and returned like a True one rather than treated as an error.
                    .AddToLog(
                        String.Format(My.Resources.PlayoutStringResources.CueListInPlayerValueSuccessText, playerReference, lSuccess),
                        AppLogItemStruct.SourceTypeEnum.MediaPlayer, RemoteLogging.LoggingLevelEnum.Normal)
                    ' The player's own success flag passes through unchanged: a player that
                    ' returns False yields BooleanResult(False) with no message or exception
                    ' attached.
                    Return New BooleanResult(lSuccess)
                Catch lEx As Exception
                    ' Exceptions from the forwarded call are returned to the caller but, unlike
                    ' failures in the outer block, are not passed to ReportError.
                    Return New BooleanResult(False, lEx)
                End Try
            End With
        Catch lEx As Exception
            ' Whatever the exception was, ReportError receives the connection-not-found text,
            ' because everything outside the inner Try lands here, including a failing lookup or
            ' activity update.
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, lEx, True, False)
            Return New BooleanResult(False, lEx)
        End Try
    End Function

    ''' <summary>
    '''     Clears Items from List
    ''' </summary>
    ''' <remarks>
    '''     The applicable player reference is normally based on a one-based index of players on the application to which
    '''     they are connected
    ''' </remarks>
    Public Async Function ListClearItemsAsync(playerReference As Integer) As Task(Of BooleanResult) _
        Implements IRemoteMediaPlayerSr.ListClearItemsAsync
        Try
            ' Clearing follows the same lookup, activity refresh and three-step precondition chain
            ' as cueing.
            Dim lRemote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With lRemote
                .UpdateMessageReceivedDate()

                If .PlayoutRemoteManagerClient Is Nothing Then _
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

                Dim lRemoteClient = .PlayoutRemoteManagerClient

                If Not lRemoteClient.IsConnected _
                    Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                If lRemoteClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing _
                    Then Return _
                        New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

                Try
                    ' ListClearItemsAsync yields no value, so finishing the await without an
                    ' exception is the only success signal.
                    Await lRemoteClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).ListClearItemsAsync()
                    .AddToLog(String.Format(My.Resources.PlayoutStringResources.ClearListInPlayerText, playerReference),
                              AppLogItemStruct.SourceTypeEnum.MediaPlayer, RemoteLogging.LoggingLevelEnum.Normal)
                    ' Success is therefore always True on this path; a player that silently
                    ' ignores the request cannot be told apart from one that cleared its list.
                    Return New BooleanResult(True)
                Catch lEx As Exception
                    Return New BooleanResult(False, lEx)
                End Try

            End With
        Catch lEx As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, lEx, True, False)
            Return New BooleanResult(False, lEx)
        End Try
    End Function

    ''' <summary>
    '''     Plays next Item in List
    ''' </summary>
    ''' <remarks>
    '''     The applicable player reference is normally based on a one-based index of players on the application to which
    '''     they are connected
    ''' </remarks>
    Public Async Function PlayNextListItemAsync(playerReference As Integer, fadeOutPreviousDuration As TimeSpan) As Task(Of BooleanResult) _
        Implements IRemoteMediaPlayerSr.PlayNextListItemAsync
        Try
            ' Playing the next item uses the same per-session lookup, so two clients with
            ' different connection ids address their own playout clients independently.
            Dim lRemote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With lRemote
                .UpdateMessageReceivedDate()

                If .PlayoutRemoteManagerClient Is Nothing Then _
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

                Dim lRemoteClient = .PlayoutRemoteManagerClient

                If Not lRemoteClient.IsConnected _
                    Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                If lRemoteClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing _
                    Then Return _
                        New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

                Try
                    ' As with clearing, completion without an exception counts as success, and
                    ' fadeOutPreviousDuration is forwarded as given with no validation here.
                    Await lRemoteClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).PlayNextListItemAsync(fadeOutPreviousDuration)
                    .AddToLog(String.Format(My.Resources.PlayoutStringResources.PlayNextListItemInPlayerValueText, playerReference),
                              AppLogItemStruct.SourceTypeEnum.MediaPlayer, RemoteLogging.LoggingLevelEnum.Normal)
                    Return New BooleanResult(True)
                Catch lEx As Exception
                    Return New BooleanResult(False, lEx)
                End Try
            End With
        Catch lEx As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, lEx, True, False)
            Return New BooleanResult(False, lEx)
        End Try
    End Function

#End Region

#Region "Seek"

    ''' <summary>
    '''     Seek item in a player
    ''' </summary>
    ''' <remarks>
    '''     The applicable player reference is normally based on a one-based index of players on the application to which
    '''     they are connected
    ''' </remarks>
    Public Async Function SeekItemAsync(playerReference As Integer, newMediaItem As MediaItem, newPosition As TimeSpan,
                                        params As MediaPlayerBase.ItemParams) _
        As Task(Of BooleanResult) Implements IRemoteMediaPlayerSr.SeekItemAsync
        ' Seeking uses the same guard sequence and error split as the list methods; only the
        ' forwarded call and the log text differ.
        Try
            Dim lRemote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With lRemote
                .UpdateMessageReceivedDate()
                If .PlayoutRemoteManagerClient Is Nothing Then _
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

                Dim lRemoteClient = .PlayoutRemoteManagerClient

                If Not lRemoteClient.IsConnected _
                    Then Return _
                        New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                If lRemoteClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing _
                    Then Return _
                        New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
                Try

                    ' Like cueing, the seek returns the player's own success flag, and
                    ' newMediaItem, newPosition and params reach the player unchanged.
                    Dim lSuccess =
                            Await lRemoteClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).SeekItemAsync(newMediaItem, newPosition, params)

                    ' The log records both the requested position and the player's flag, so a
                    ' refused seek can be matched to the position that was asked for.
                    .AddToLog(
                        String.Format(My.Resources.PlayoutStringResources.SeekItemInPlayerValueToValueSuccessText, playerReference,
                                      newPosition, lSuccess), AppLogItemStruct.SourceTypeEnum.MediaPlayer, RemoteLogging.LoggingLevelEnum.Normal)
                    Return New BooleanResult(lSuccess)
                Catch lEx As Exception
                    Return New BooleanResult(False, lEx)
                End Try
            End With
        Catch lEx As Exception
            ' Failures before the seek call are reported with the same connection text as in the
            ' other methods, then returned with the exception attached.
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, lEx, True, False)
            Return New BooleanResult(False, lEx)
        End Try
    End Function

#End Region
End Class
