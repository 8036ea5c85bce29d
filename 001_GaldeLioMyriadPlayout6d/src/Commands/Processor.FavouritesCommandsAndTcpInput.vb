' Handles favourites commands and text commands that arrive over a TCP listener. Each batch of TCP
' messages is checked for a help request; otherwise the messages are joined into one string, which
' DoTcpCommandAsync runs through PerformCommandAsync and answers as JSON on the same client
' stream. Favourites commands check the verb, the parameters and the current favourites set, then
' fire or cue a favourite by its one-based index. WaitForPlayerAsync returns once a player holding
' a given media id becomes empty or the token is cancelled.
#Region "Imports"

Imports System.Threading
Imports GaldeLio.Common6.Logging.DebugLogging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase
Imports Newtonsoft.Json

#End Region

Namespace Commands
Partial Public Class Processor
	Inherits ProcessorBase


#Region "Private methods"


	''' <summary>
	''' Returns at once unless the player exists and holds the given media id. Otherwise it waits on
	''' a semaphore that the player's action event releases once the status reads Empty.
	''' </summary>
	Private Async Function WaitForPlayerAsync(ByVal commandType As PlayersCommandTypeEnum, ByVal player As MediaPlayerBase, ByVal playingMediaId As Integer, ByVal cts As CancellationTokenSource) As Task
		' See if any player has loaded our media file

		If player IsNot Nothing AndAlso player.MediaId = playingMediaId Then

			' Starts at zero so WaitAsync blocks until the handler's first Release.
			Dim playerLoadedResetEvent As SemaphoreSlim = New SemaphoreSlim(0)

			Dim playerActionHandler = Sub(actionSender As MediaPlayerBase, actionArgs As MediaPlayerState.PlayerEventArgs)
										  ' Tests the captured player's state, not actionSender,
										  ' on every action event.
										  If player.State.Status = MediaPlayerState.StatusEnum.Empty Then
											  playerLoadedResetEvent.Release()
										  End If
									  End Sub

			AddHandler player.ActionEvent, playerActionHandler

			' Checked after subscribing, so an event that arrives before the wait still leaves a
			' count to take. A player that is already Empty skips the wait, since no further event
			' may come.
			If player.MediaId.Equals(playingMediaId) AndAlso player.State.Status <> MediaPlayerState.StatusEnum.Empty Then

				Try

					' Cancellation and any other failure simply end the wait.
					Await playerLoadedResetEvent.WaitAsync(cts.Token)

				Catch ex As OperationCanceledException

				Catch ex As Exception

				End Try

			End If

			' Runs on every path through the Try, so the handler never outlives this call.
			RemoveHandler player.ActionEvent, playerActionHandler

		End If

	End Function


	''' <summary>
	''' A "?" or "help" anywhere in the batch only sends the command list and drops the rest of the
	''' batch.
	''' </summary>
	Private Async Sub _TcpListenerHost_MessageReceived(sender As TCPListenerHost, e As TCPListenerHost.MessagesReceivedEventArgs) Handles _TcpListenerHost.MessagesReceived

		Dim combinedMessageString As String = ""

		For Each s As String In e.Messages

			Select Case s.ToLower

				Case "?", "help"	' Send the available commands
					Try
						Await sender.SendMessageAsync(e.Client.GetStream, GetAvailableCommandsText())
					Catch ex As Exception
					End Try
					Return

				' Example: messages "a" and "b" become "a" & vbCrLf & "b" & vbCrLf, which is
				' parsed as one command text.
				Case Else
					combinedMessageString &= s & vbCrLf

			End Select

		Next

		' Then parse it into commands and process it
		DoTcpCommandAsync(sender, combinedMessageString, e)

	End Sub


#End Region

#Region "Public methods"


	Public Overrides Async Function HandleFavouritesCommandAsync(ByVal objectVerb As String, ByVal parametersArray() As String) As Task(Of PerformResult)

		Const THIS_METHOD_NAME As String = "HandleFavouritesCommandAsync"

		___BRDebug.EnterMethod2(DebugMode.Verbose, "", THIS_METHOD_NAME)

		' An empty or whitespace verb fails before anything else is looked at.
		If String.IsNullOrWhiteSpace(objectVerb) Then
			___BRDebug.ExitMethod2(DebugMode.Verbose, "failed, no Verb", THIS_METHOD_NAME)
			Return New PerformResult(PerformResult.ResultEnum.Failed_NoVerb, My.Resources.CommandResources.NoVerbText)
		End If

		Dim favouriteCommandType As FavouriteCommandTypeEnum = FavouriteCommandTypeEnum.NotSet
		' The parse result is not checked. A verb that is not Fire or Cue ends in the final Case
		' Else.
		Dim success As Boolean = [Enum].TryParse(objectVerb, True, favouriteCommandType)

		Dim favouritesModel As FavouritesModel = My.Application.Favourites

		' Parameters are required even before the verb is judged, so a bad verb with no parameters
		' reports missing parameters.
		If parametersArray Is Nothing OrElse parametersArray.Count < 1 Then
			___BRDebug.ExitMethod2(DebugMode.Verbose, "failed, no parameters", THIS_METHOD_NAME)
			Return New PerformResult(PerformResult.ResultEnum.Failed_InvalidParameter, My.Resources.GeneralResources.NoParametersText)
		End If

		If favouritesModel.CurrentSet Is Nothing Then
			___BRDebug.ExitMethod2(DebugMode.Verbose, "failed, no current Set", THIS_METHOD_NAME)
			Return New PerformResult(PerformResult.ResultEnum.Failed_InvalidParameter, My.Resources.CommandResources.NoCurrentFavouritesSetText)
		End If

		' Val reads the leading number, so "3x" gives 3 and "x" gives 0.
		Dim playerIndex As Integer = CInt(Val(parametersArray(0)))

		Dim favouriteIndex As Integer = 0

		Select Case favouriteCommandType

			Case FavouriteCommandTypeEnum.Fire, FavouriteCommandTypeEnum.Cue

				' Fire and Cue need a second parameter holding the favourite index.
				If parametersArray.Count <= 1 Then
					___BRDebug.ExitMethod2(DebugMode.Verbose, "failed, missing parameters", THIS_METHOD_NAME)
					Return New PerformResult(PerformResult.ResultEnum.Failed_InvalidParameter, My.Resources.FavouritesResources.CmdParametersRequiredStationidFavouriteindexText)
				End If

				favouriteIndex = CInt(Val(parametersArray(1)))

				' One-based: with 5 favourites, 1 to 5 pass and 0 or 6 fail.
				If Not IsInRange(favouriteIndex, 1, favouritesModel.CurrentSet.FavouritesList.Count) Then
					___BRDebug.ExitMethod2(DebugMode.Verbose, "failed, invalid favouriteIndex:" & favouriteIndex.ToString, THIS_METHOD_NAME)
					Return New PerformResult(PerformResult.ResultEnum.Failed_PlayerIndexOutOfRange, String.Format(My.Resources.CommandResources.PlayerInvalidPlayerIndexColonText, favouriteIndex))
				End If

		End Select

		Dim mediaPlayer As MediaPlayerBase = Nothing

		Select Case favouriteCommandType

			' The favourites model returns the player it used, or Nothing on failure.
			Case FavouriteCommandTypeEnum.Fire

				' Can fire favourite
				mediaPlayer = Await favouritesModel.FireFavouriteByIndexAsync(favouriteIndex).ConfigureAwait(False)

				If mediaPlayer IsNot Nothing Then
					___BRDebug.ExitMethod2(DebugMode.Verbose, "success", THIS_METHOD_NAME)
					Return New PerformResult(PerformResult.ResultEnum.OK)
				Else
					___BRDebug.ExitMethod2(DebugMode.Verbose, "failed", THIS_METHOD_NAME)
					Return New PerformResult(PerformResult.ResultEnum.Failed, My.Resources.CommandResources.PlayerFailedToPlayText)
				End If

			Case FavouriteCommandTypeEnum.Cue

				' Can cue media file
				mediaPlayer = Await favouritesModel.CueFavouriteByIndexAsync(favouriteIndex, True).ConfigureAwait(False)

				If mediaPlayer IsNot Nothing Then
					___BRDebug.ExitMethod2(DebugMode.Verbose, "success", THIS_METHOD_NAME)
					Return New PerformResult(PerformResult.ResultEnum.OK)
				Else
					___BRDebug.ExitMethod2(DebugMode.Verbose, "failed", THIS_METHOD_NAME)
					Return New PerformResult(PerformResult.ResultEnum.Failed, My.Resources.CommandResources.PlayerFailedToPlayText)
				End If

			' Any verb other than Fire or Cue is reported back in the message.
			Case Else
				___BRDebug.ExitMethod2(DebugMode.Verbose, "failed, unknown command", THIS_METHOD_NAME)
				Return New PerformResult(PerformResult.ResultEnum.Failed_BadVerb, String.Format(My.Resources.CommandResources.InvalidVerbColonText, objectVerb))

		End Select

	End Function


	''' <summary>
	''' Treats the whole joined text as one command from the TCP source. The result is serialized to
	''' JSON and written back to the sending client, and send errors are ignored.
	''' </summary>
	Private Async Sub DoTcpCommandAsync(sender As TCPListenerHost, combinedMessageString As String, e As TCPListenerHost.MessagesReceivedEventArgs)

		' First attempt to process as a standard command
		Dim result As PerformResult = Await PerformCommandAsync(combinedMessageString, "", CommandSourceEnum.ViaTcp, 0)

		Try

			' Send result via Json back to the client
			Await sender.SendMessageAsync(e.Client.GetStream, JsonConvert.SerializeObject(result))

		Catch ex As Exception

		End Try

	End Sub


#End Region


End Class
End Namespace
