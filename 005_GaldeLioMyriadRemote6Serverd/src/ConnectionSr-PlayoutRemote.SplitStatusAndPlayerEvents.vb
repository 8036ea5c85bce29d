' Two hub methods pass a client's request on to its playout location over SignalR. Each finds the
' remote connection for the calling client's connection id and records that a message arrived. It
' then checks that a playout client exists and is connected, and calls the playout hub method of
' the same name. Each failure comes back as a result object with a fail message instead of an
' exception, and trace entry and exit calls wrap every path.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.Extensions
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)
	Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, Core.News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, Core.MyriadTasks.ITasksSr, IConnectionSr, IDirectorySr, IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr

#Region "Loading toolbar items"
	''' <summary>
	''' Get the split status from the playout
	'''
	''' </summary>
	''' <returns>The split status of the playout, or a failed result if no connection to the playout exists.</returns>
	Public Async Function SplitsGetSplitStatus() As Task(Of ObjectResult(Of SplitStatus))
		' This is paired with the exit call in Finally, so the trace stays balanced on every
		' return and on exceptions.
		___BRDebug.EnterMethod2(DebugMode.Trace, "", "SplitsGetSplitStatus", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4281)
		Try
			' If no connection matches the caller's id, the next line fails, whether this throws
			' or returns Nothing, and the Catch reports the connection as not found.
			Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			' The time is stamped before any check, so a request that then fails still counts as
			' activity.
			remoteConnection.UpdateMessageReceivedDate()
			' A playout client that was never opened and one that is present but disconnected give
			' different fail messages.
			If remoteConnection.PlayoutRemoteManagerClient Is Nothing Then
				Return New ObjectResult(Of SplitStatus)() With {.FailMessage = PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText}
			Else
				With remoteConnection.PlayoutRemoteManagerClient
					If Not .IsConnected Then
						Return New ObjectResult(Of SplitStatus) With {.FailMessage = PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText}
					End If
					' Awaiting here means a fault in the remote call lands in the Catch below, and
					' the playout's own result is returned unchanged.
					Return Await .HubProxy.Invoke(Of ObjectResult(Of SplitStatus))("SplitsGetSplitStatus")
				End With
			End If
		Catch ex As Exception
			' The returned result carries both the exception and the reported message.
			Dim report = ___BRDebug.ReportError(RESStringResources.CouldntFindConnectionErrorText, ex, True)
			Return New ObjectResult(Of SplitStatus)(ex) With {.FailMessage = report}
		Finally
			___BRDebug.ExitMethod2(DebugMode.Trace, "", "SplitsGetSplitStatus", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4307)
		End Try
	End Function

	''' <summary>
	''' Request the playout sends an event for every split player begining to start.
	'''
	''' </summary>
	Public Async Function SplitPlayerStartEvents() As Task(Of BooleanResult) Implements IConnectionSr.SplitPlayerStartEvents
		___BRDebug.EnterMethod2(DebugMode.Trace, "", "SplitPlayerStartEvents", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4316)
		Try
			Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			remoteConnection.UpdateMessageReceivedDate()
			If remoteConnection.PlayoutRemoteManagerClient Is Nothing Then
				Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText}
			Else
				With remoteConnection.PlayoutRemoteManagerClient
					If Not .IsConnected Then
						Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText}
					End If
					' The playout's acknowledgement is passed back as is; the failure paths above
					' report False.
					Return Await .HubProxy.Invoke(Of BooleanResult)("SplitPlayerStartEvents")
				End With
			End If
		Catch ex As Exception
			' This has the same handling as the status request: the report text becomes the fail
			' message next to the exception.
			Dim report = ___BRDebug.ReportError(RESStringResources.CouldntFindConnectionErrorText, ex, True)
			Return New BooleanResult(ex) With {.FailMessage = report}
		Finally
			___BRDebug.ExitMethod2(DebugMode.Trace, "", "SplitPlayerStartEvents", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4342)
		End Try
	End Function
#End Region
End Class
