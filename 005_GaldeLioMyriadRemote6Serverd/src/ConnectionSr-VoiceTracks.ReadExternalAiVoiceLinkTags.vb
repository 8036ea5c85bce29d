' Serves a hub call that returns an external provider's AI voice link tags, keyed by tag with
' display names as values, for the calling client's station. The caller's RemoteConnection is
' found from the SignalR connection id and its last-message date is refreshed. The station's AI
' voice break feature is checked before the request goes to the chosen provider. Failures come
' back as result objects with a message, not as exceptions.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AiVoiceLinks
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR


Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)
	Implements IConnectionSr
	Implements ISecuritySr
	Implements MyriadPlayoutCore6.ICredentialsSr
	Implements MyriadRemote6.Core.IDatabaseSr
	Implements MyriadPlayoutCore6.IStationSr
	Implements MyriadPlayoutCore6.Connections.RES.ILogSr
	Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager
	Implements MyriadPlayoutCore6.Connections.RES.IScheduleSr
	Implements MyriadPlayoutCore6.Connections.RES.IMediaSr
	Implements MyriadPlayoutCore6.Connections.RES.IDirectorySr

	Implements IFavouritesSr
	Implements IAnalysisSr
	Implements IOcpSr
	Implements IVoiceTracksSr
	Implements MyriadNewsDatabaseCore6.INewsSr6
	Implements ITasksSr
	Implements IReportsSr
	Implements INewsSr
	Implements ISessionSr
	Implements IPlayHistorySr
	Implements IImporterGroupsSr

	''' <summary>
	''' Reads a list of the AI Voice Link Tags from the specified provider
	''' </summary>
	''' <param name="provider">The provider to read the list from</param>
	''' <returns>The tags and display names to show to the user</returns>
	Public Async Function ReadExternalAiVoiceLinkTags(provider As ExternalAiVoiceLinkProviderEnum) As Task(Of ObjectResult(Of Dictionary(Of String, String))) Implements IVoiceTracksSr.ReadExternalAiVoiceLinkTags
		___BRDebug.EnterMethod2("provider" & CInt(provider))
		Try
			' Any exception from this lookup or the calls after it is caught below and reported as
			' a failed result.
			Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

			connection.UpdateMessageReceivedDate()

			' The feature is checked before the provider is chosen, so a station without it gets
			' the not-enabled message and nothing is downloaded.
			If Not Await connection.MyriadDatabase.IsStationFeatureEnabledAsync(connection.StationId, EnablerCodeFeaturesFlags.ScheduleAIVoiceBreaks) Then
				___BRDebug.Append("Does not have Schedule AI Voice Link feature")
				Return New ObjectResult(Of Dictionary(Of String, String)) With {.FailMessage = PlayoutStringResources.ThisStationIsNotEnabledForAIVoiceLinksText}
			End If

			Select Case provider
				Case ExternalAiVoiceLinkProviderEnum.FuturiAudiAi
					Dim ret = Await New FuturiAudioAiGenerator(connection.MyriadDatabase, connection.StationId).DownloadAvailableBreaknotesAsync(Nothing)
					' The null-conditional operators let a missing result or dictionary log an
					' empty count instead of throwing.
					___BRDebug.Append($"Result count: '{ret?.Result?.Count}'")
					' The generator's result is returned as it is, so its own fail message reaches
					' the client.
					Return ret

				Case Else
					Return New ObjectResult(Of Dictionary(Of String, String))(PlayoutStringResources.InvalidAIProviderSpecifiedText, Nothing)
			End Select

		Catch ex As Exception
			Dim errorText As String = ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New ObjectResult(Of Dictionary(Of String, String))(errorText, ex)
		Finally
			' This runs on every return inside the Try, including the early feature-check return,
			' so each EnterMethod2 call is matched by an exit.
			___BRDebug.ExitMethod2()
		End Try

	End Function

End Class
