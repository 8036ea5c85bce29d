' Relays four playback commands (play, pause, cue a segment, play a segment) from a SignalR hub
' caller to one media player at the playout location that caller has connected to. Each method
' finds the caller's remote connection by its SignalR connection id and stamps it as having
' received a message. It then checks, in order, that a playout client exists, that it is connected
' and that it exposes media players, before awaiting the command on the player picked by
' playerReference. Outcomes come back as a BooleanResult instead of an exception: failed checks
' carry a resource message, errors from the player call are wrapped as they are, and earlier
' errors are also reported through the debug helper.
Imports System.Threading.Tasks

Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6.Connections
Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)

#Region " IPlayoutManager / Interface implementation "

#Region " IMediaEngineRemoteManager "

	''' <summary>
	''' Forwards actionSource to the player unchanged, and the Boolean the player returns becomes
	''' the value of the BooleanResult.
	''' </summary>
	Public Async Function PlayAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IPlayoutManager.PlayAsync
		' Paired with ExitMethod2 in the Finally block, so the exit is recorded on every early
		' return and on every caught exception.
		___BRDebug.EnterMethod2()

		Try
			' The lookup and the timestamp come before any check, so the connection is marked as
			' active even when the request is then rejected.
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()
			' A client that has not been opened gives a different message from one that exists but
			' is disconnected, so callers can tell the two states apart.
			If connection.PlayoutRemoteManagerClient Is Nothing Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient = connection.PlayoutRemoteManagerClient
			If Not playoutManagerClient.IsConnected Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			' The null-conditional folds a missing media engine and a missing player collection
			' into the same message, with no exception.
			If playoutManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
			End If

			' This inner handler catches any exception from indexing the player or from the
			' awaited command and returns it inside the result, skipping the error report made by
			' the outer handler.
			Try
				Dim result = Await playoutManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).PlayAsync(actionSource)
				' The log entry is written whenever the player call returns, with the player
				' reference and the returned Boolean as the two format values, so a False result
				' is logged here too.
				connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.PlayPlayerValueSuccessText, playerReference, result), AppLogItemStruct.SourceTypeEnum.Player, RemoteLogging.LoggingLevelEnum.Info)
				Return New BooleanResult(result)
			Catch ex As Exception
				Return New BooleanResult(False, ex)
			End Try
		Catch ex As Exception
			' Anything thrown before the player call, for example while using the looked-up
			' connection, ends up here and is reported with the could-not-find-connection text.
			___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(False, ex)
		Finally
			___BRDebug.ExitMethod2()
		End Try
	End Function

	''' <summary>
	''' Follows the same guard sequence as PlayAsync and differs only in the player method it calls
	''' and in its log text, so a change to the checks has to be made in all four methods.
	''' </summary>
	Public Async Function PauseAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IPlayoutManager.PauseAsync
		___BRDebug.EnterMethod2()

		Try
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()
			If connection.PlayoutRemoteManagerClient Is Nothing Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient = connection.PlayoutRemoteManagerClient
			If Not playoutManagerClient.IsConnected Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			If playoutManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
			End If

			Try
				' actionSource reaches the player's PauseAsync unchanged, just as it does for
				' play.
				Dim result = Await playoutManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).PauseAsync(actionSource)
				connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.PausePlayerValueSuccessText, playerReference, result), AppLogItemStruct.SourceTypeEnum.Player, RemoteLogging.LoggingLevelEnum.Info)
				Return New BooleanResult(result)
			Catch ex As Exception
				Return New BooleanResult(False, ex)
			End Try
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(False, ex)
		Finally
			___BRDebug.ExitMethod2()
		End Try
	End Function

	''' <summary>
	''' The media item, timing, segment type and params are passed to the player exactly as given,
	''' and nothing here validates them, so Nothing values reach the player call as they are.
	''' </summary>
	Public Async Function CueItemSegmentAsync(playerReference As Integer, newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IPlayoutManager.CueItemSegmentAsync
		___BRDebug.EnterMethod2()

		Try
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()
			If connection.PlayoutRemoteManagerClient Is Nothing Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient = connection.PlayoutRemoteManagerClient
			If Not playoutManagerClient.IsConnected Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			If playoutManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
			End If

			Try
				' Only a cue is requested here; the player call itself decides whether the segment
				' is loaded, and its Boolean is returned without being interpreted.
				Dim result = Await playoutManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).CueItemSegmentAsync(newMediaItem, segment, segmentType, params)
				connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.CueItemSegmentInPlayerValueSuccessText, playerReference, result), AppLogItemStruct.SourceTypeEnum.Player, RemoteLogging.LoggingLevelEnum.Info)
				Return New BooleanResult(result)
			Catch ex As Exception
				Return New BooleanResult(False, ex)
			End Try
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(False, ex)
		Finally
			___BRDebug.ExitMethod2()
		End Try
	End Function

	''' <summary>
	''' Takes the same arguments as CueItemSegmentAsync but calls the player's PlayItemSegmentAsync.
	''' </summary>
	Public Async Function PlayItemSegmentAsync(playerReference As Integer, newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IPlayoutManager.PlayItemSegmentAsync
		___BRDebug.EnterMethod2()

		Try
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()
			If connection.PlayoutRemoteManagerClient Is Nothing Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
			End If

			Dim playoutManagerClient = connection.PlayoutRemoteManagerClient
			If Not playoutManagerClient.IsConnected Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
			End If

			If playoutManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
			End If

			Try
				Dim result = Await playoutManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).PlayItemSegmentAsync(newMediaItem, segment, segmentType, params)
				' Uses its own resource text, so each of the four commands can be told apart in
				' the connection log.
				connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.PlayItemSegmentInPlayerValueSuccessText, playerReference, result), AppLogItemStruct.SourceTypeEnum.Player, RemoteLogging.LoggingLevelEnum.Info)
				Return New BooleanResult(result)
			Catch ex As Exception
				Return New BooleanResult(False, ex)
			End Try
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(False, ex)
		Finally
			' Runs after the Return value has been built, so the exit trace comes after the result
			' is chosen but before the task completes.
			___BRDebug.ExitMethod2()
		End Try
	End Function

#End Region

#End Region

End Class
