' Forwards a remote client's request for the current split player's advert breaks to its playout
' location and relays the answer. The caller's remote connection is looked up by SignalR
' connection id and its last-message time refreshed. It then checks that a playout client exists
' and is connected before invoking the same-named method on that client's hub proxy. Failures come
' back as a result with a fail message rather than as a thrown exception.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadDatabaseCore6.Events
Imports GaldeLio.MyriadDatabaseCore6.Persistence
Imports GaldeLio.MyriadDatabaseCore6.Voxpops
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Events
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.Reports
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports SignalRResults = GaldeLio.MyriadPlayoutCore6.Connections.SignalR.Results
Imports System.Threading.Tasks
Imports GaldeLio.MyriadDatabaseCore6.Players.Split
Imports Newtonsoft.Json

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)

#Region "MyriadRemote - from player"
	Public Async Function ReadCurrentSplitPlayerBreaks() As Task(Of ObjectResult(Of List(Of AdvertBreak))) Implements IConnectionSr.ReadCurrentSplitPlayerBreaks
		Try
			Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

			rc.UpdateMessageReceivedDate()

			' The two checks keep two cases apart, a playout connection never opened and one that
			' is no longer connected, so each returns its own fail message before any proxy call
			' is tried.
			If rc.PlayoutRemoteManagerClient Is Nothing Then
				Return New ObjectResult(Of List(Of AdvertBreak))() With {
				.FailMessage = PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText
				}
			End If

			Dim playoutRemoteManagerClient = rc.PlayoutRemoteManagerClient

			If Not playoutRemoteManagerClient.IsConnected Then
				Return New ObjectResult(Of List(Of AdvertBreak))() With {
				.FailMessage = PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText
				}
			End If

			' The method name string must match the playout hub's method name, and the playout
			' side's result is returned to the caller unchanged.
			Return Await playoutRemoteManagerClient.HubProxy.Invoke(Of ObjectResult(Of List(Of AdvertBreak)))("ReadCurrentSplitPlayerBreaks")

		Catch ex As Exception
			' Any exception above is caught here; the string returned by ReportError becomes the
			' fail message, and the exception itself is also passed into the result.
			Dim failMessage As String = ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New ObjectResult(Of List(Of AdvertBreak))(ex) With {
			.FailMessage = failMessage
			}
		End Try
	End Function
#End Region

End Class
