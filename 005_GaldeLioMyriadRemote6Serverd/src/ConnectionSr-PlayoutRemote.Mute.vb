' Handles requests from hub clients to mute or unmute audio output, either for every player of the
' playout location's media engine or for one player chosen by its reference, each with a fade
' duration. Every method takes the same path: it finds the caller's RemoteConnection from the
' SignalR connection id and stamps its message-received date. It then checks, in order, that a
' playout manager client exists, that it is connected and that it exposes media players, records a
' metrics event, and awaits the remote call. A failed check returns a False BooleanResult carrying
' a localized message rather than throwing.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.PropertyChanged

''' <summary> The end point to which RES 6d clients connect.  </summary>
Partial Public Class ConnectionSr
   Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "Mute"

   ''' <summary>
   ''' Asks the media engine to fade all its players to silence over fadeDuration, and wraps the
   ''' engine's own BooleanResult in a new one for the caller.
   ''' </summary>
   Public Async Function MuteAllPlayersAsync(ByVal fadeDuration As TimeSpan) As Task(Of BooleanResult) Implements Core.ISessionSr.MuteAllPlayersAsync

     Try
       ' Context.ConnectionId is the SignalR id of the calling client, so each call acts only on
       ' that caller's session. An exception from this lookup or from the date update falls to the
       ' outer Catch.
       Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
       ' The date is stamped before any check, so a request that is then rejected still counts as
       ' activity on this connection.
       connection.UpdateMessageReceivedDate()

       If connection.PlayoutRemoteManagerClient Is Nothing Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
       End If

       Dim RC As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
       If RC.IsConnected = False Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
       End If

       ' The null-conditional makes this one test cover both a missing MediaEngineRemote and a
       ' missing player list. Passing it guarantees that the later MediaEngineRemote dereference
       ' has a value.
       If RC.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
       End If

       ' The event is logged only after all three checks pass, so rejected requests record
       ' nothing. For example, a fade of 1500 ms is logged as fadeDurationSecs 1.5.
       _Metrics.TrackEvent("MuteAllPlayers",
                           Metrics.GetPropertiesFromPairsArray("fadeDurationSecs", fadeDuration.TotalSeconds.ToInvariantString), Nothing)

       ' Exceptions from the remote call are caught here and returned as False with the exception,
       ' without going through ReportError.
       Try
         Dim br As BooleanResult = Await RC.MediaEngineRemote.MuteAllPlayersAsync(fadeDuration)
         Return New BooleanResult(br)

       Catch ex As Exception
         Return New BooleanResult(False, ex)
       End Try

     Catch ex As Exception
       ' Only exceptions thrown before the inner Try reach this point. These include lookup,
       ' stamping and metrics failures, and they are all reported under the
       ' could-not-find-connection text.
       ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
       Return New BooleanResult(False, ex)
     End Try
   End Function

   ''' <summary>
   ''' Mirrors MuteAllPlayersAsync with the same checks in the same order, but asks the engine to
   ''' restore all players' output over fadeDuration.
   ''' </summary>
   Public Async Function UnMuteAllPlayersAsync(ByVal fadeDuration As TimeSpan) As Task(Of BooleanResult) Implements Core.ISessionSr.UnMuteAllPlayersAsync

     Try
       Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
       connection.UpdateMessageReceivedDate()

       If connection.PlayoutRemoteManagerClient Is Nothing Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
       End If

       Dim RC As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
       If RC.IsConnected = False Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
       End If

       If RC.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
       End If

       ' Only the event name distinguishes this from the mute metric, and the recorded property is
       ' again the fade in seconds.
       _Metrics.TrackEvent("UnMuteAllPlayers",
                           Metrics.GetPropertiesFromPairsArray("fadeDurationSecs", fadeDuration.TotalSeconds.ToInvariantString), Nothing)

       Try
         Dim br As BooleanResult = Await RC.MediaEngineRemote.UnMuteAllPlayersAsync(fadeDuration)
         Return New BooleanResult(br)

       Catch ex As Exception
         Return New BooleanResult(False, ex)
       End Try

     Catch ex As Exception
       ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
       Return New BooleanResult(False, ex)
     End Try

   End Function


   ''' <summary>
   ''' Mutes a single player. playerReference goes straight into Players as its index, with no range
   ''' check in this method.
   ''' </summary>
   Public Async Function MuteAsync(playerReference As Integer, fadeDuration As TimeSpan) As Task(Of BooleanResult) Implements ISessionSr.MuteAsync

     Try
       Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
       connection.UpdateMessageReceivedDate()

       If connection.PlayoutRemoteManagerClient Is Nothing Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
       End If

       Dim RC As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
       If RC.IsConnected = False Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
       End If

       If RC.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
       End If

       ' The event records the fade duration but not which player was targeted.
       _Metrics.TrackEvent("MutePlayer",
                           Metrics.GetPropertiesFromPairsArray("fadeDurationSecs", fadeDuration.TotalSeconds.ToInvariantString), Nothing)

       Try
         ' A playerReference that Players cannot resolve throws inside the inner Try, so the
         ' caller gets False with the exception. The Boolean from MuteOutputAsync becomes the
         ' result's success flag with no message.
         Dim mute As Boolean = Await RC.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).MuteOutputAsync(fadeDuration)
         Return New BooleanResult(mute)

       Catch ex As Exception
         Return New BooleanResult(False, ex)
       End Try

     Catch ex As Exception
       ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
       Return New BooleanResult(False, ex)
     End Try

   End Function

   ''' <summary>
   ''' The counterpart of MuteAsync for one player: same checks and error handling, but it calls
   ''' UnMuteOutputAsync.
   ''' </summary>
   Public Async Function UnMuteAsync(playerReference As Integer, fadeDuration As TimeSpan) As Task(Of BooleanResult) Implements ISessionSr.UnMuteAsync

     Try
       Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
       connection.UpdateMessageReceivedDate()

       If connection.PlayoutRemoteManagerClient Is Nothing Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
       End If

       Dim RC As PlayoutManagerClient = connection.PlayoutRemoteManagerClient
       If RC.IsConnected = False Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
       End If

       If RC.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
         Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
       End If

       _Metrics.TrackEvent("UnMutePlayer",
                           Metrics.GetPropertiesFromPairsArray("fadeDurationSecs", fadeDuration.TotalSeconds.ToInvariantString), Nothing)

       Try
         ' As in MuteAsync, a bad playerReference or a remote failure becomes a False result here.
         ' Success is just the Boolean the player returns.
         Dim mute As Boolean = Await RC.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).UnMuteOutputAsync(fadeDuration)
         Return New BooleanResult(mute)

       Catch ex As Exception
         Return New BooleanResult(False, ex)
       End Try

     Catch ex As Exception
       ' Reached only by failures before the player call, which are reported and then returned as
       ' a False result.
       ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
       Return New BooleanResult(False, ex)
     End Try

   End Function

#End Region

 End Class
