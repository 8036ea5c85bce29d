' These SignalR hub methods let a remote client read and change volume settings on one media
' player at the playout location its session has opened. Each call finds the caller's connection
' by its SignalR connection id and marks a message as received. It then passes three gates in
' order: the playout client exists, it is connected, and its media engine exposes a player
' collection. Any gate that fails returns a failed result carrying a localized message instead of
' throwing. Only then is the call handed to `Players(playerReference)`. Enter and exit tracing
' wraps every path, including the early returns.
#Region "Imports"

Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadRemote6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.SmoothStream6

#End Region

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)
	Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, ITasksSr, IConnectionSr, IDirectorySr, IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr

#Region "Media Player Support"

#Region "Media Player Property Support"

	''' <summary>
	''' Assigns the player's `DefaultVolume` directly rather than awaiting a remote call. There is
	''' no inner handler, so an exception from the player lookup or the assignment reaches the outer
	''' catch, which reports it.
	''' </summary>
	Public Async Function SetDefaultVolumeAsync(ByVal playerReference As Integer, ByVal newVolume As Single) As Task(Of BooleanResult)

		___BRDebug.EnterMethod2(DMC.RES_DbgMode, "", "SetDefaultVolumeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3158)

		' Nothing else here is awaited, so this completes at once and the whole body runs on the
		' caller's thread before the task is returned.
		Await Task.CompletedTask

		Try
			' If no connection is registered for this id, the next line throws
			' `NullReferenceException`. The outer handler turns that into a failed result.
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			' The gates run in this order so the client gets the most specific reason: location
			' never opened, then not connected, then no media engine.
			If connection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

			Dim playoutManagerClient = connection.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

			' The null-conditional makes a missing `MediaEngineRemote` and a missing
			' `RemoteMediaPlayers` produce the same message, so the dereference below cannot hit
			' Nothing at either level.
			If playoutManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

			' `playerReference` is used as-is to select the player; no range check is made before
			' indexing.
			playoutManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).DefaultVolume = newVolume

			Return New BooleanResult(True)

		Catch ex As Exception
			' Reached for any exception in the try block, not only a failed connection lookup, yet
			' it is always reported under the couldn't-find-connection text.
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(False, ex)
		Finally
			___BRDebug.ExitMethod2(DMC.RES_DbgMode, "", "SetDefaultVolumeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3190)
		End Try

	End Function

#End Region

#Region "Media Player Method Support"

	''' <summary>
	''' Forwards the change to the chosen player and wraps the player's Boolean reply. True means
	''' the player accepted the add or update.
	''' </summary>
	Public Async Function AddOrUpdateVolumeChangeAsync(ByVal playerReference As Integer, ByVal change As VolumeChange) As Task(Of BooleanResult)

		___BRDebug.EnterMethod2(DMC.RES_DbgMode, "", "AddOrUpdateVolumeChangeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3195)

		Try

			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			If connection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

			Dim playoutManagerClient = connection.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

			If playoutManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

			' Exceptions from indexing the player or from its own call land here. They return a
			' failed result without being reported, so only lookup and gate failures reach the
			' debug report.
			Try
				Dim result = Await playoutManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).AddOrUpdateVolumeChangeAsync(change)

				Return New BooleanResult(result)

			Catch ex As Exception

				Return New BooleanResult(False, ex)

			End Try

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(False, ex)
		Finally
			___BRDebug.ExitMethod2(DMC.RES_DbgMode, "", "AddOrUpdateVolumeChangeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3228)
		End Try

	End Function

	''' <summary>
	''' The change to remove is identified by its `VolumeChangeReasonEnum` value rather than by a
	''' `VolumeChange` object.
	''' </summary>
	Public Async Function RemoveVolumeChangeAsync(ByVal playerReference As Integer, ByVal changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of BooleanResult)

		___BRDebug.EnterMethod2(DMC.RES_DbgMode, "", "RemoveVolumeChangeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3233)

		Try

			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			If connection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

			Dim playoutManagerClient = connection.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

			If playoutManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

			' As in the add method, player-side failures are returned to the client unreported.
			Try
				Dim result = Await playoutManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).RemoveVolumeChangeAsync(changeReference)

				Return New BooleanResult(result)

			Catch ex As Exception

				Return New BooleanResult(False, ex)

			End Try

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(False, ex)
		Finally
			___BRDebug.ExitMethod2(DMC.RES_DbgMode, "", "RemoveVolumeChangeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3266)
		End Try

	End Function

	''' <summary>
	''' Returns the player's volume-change references as integers inside an `ObjectResult`. On a
	''' gate failure the list is Nothing and the message explains why.
	''' </summary>
	Public Async Function GetVolumeChangeReferencesAsync(ByVal playerReference As Integer) As Task(Of ObjectResult(Of List(Of Integer)))

		___BRDebug.EnterMethod2(DMC.RES_DbgMode, "", "GetVolumeChangeReferencesAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3271)

		Try

			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			' The typed Nothing selects the value-plus-message constructor rather than leaving the
			' overload to be inferred from an untyped Nothing.
			If connection.PlayoutRemoteManagerClient Is Nothing Then Return New ObjectResult(Of List(Of Integer))(CType(Nothing, List(Of Integer)), PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

			Dim playoutManagerClient = connection.PlayoutRemoteManagerClient

			If Not playoutManagerClient.IsConnected Then Return New ObjectResult(Of List(Of Integer))(CType(Nothing, List(Of Integer)), PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

			If playoutManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New ObjectResult(Of List(Of Integer))(CType(Nothing, List(Of Integer)), PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

			Try
				Dim result = Await playoutManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).GetVolumeChangeReferencesAsync()

				Return New ObjectResult(Of List(Of Integer))(result)

			Catch ex As Exception

				' Uses the exception constructor, so the client receives the error and no list.
				Return New ObjectResult(Of List(Of Integer))(ex)

			End Try

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of List(Of Integer))(ex)
		Finally
			' Runs after every return above, including the gate returns, so each entry trace is
			' matched by an exit trace.
			___BRDebug.ExitMethod2(DMC.RES_DbgMode, "", "GetVolumeChangeReferencesAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 3304)
		End Try

	End Function

#End Region

#End Region

End Class
