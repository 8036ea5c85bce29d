' Returns research information for one media item to the calling remote client. It resolves the
' caller's RemoteConnection, then stops early when no research engine is set up or the station
' lacks the basic schedule control feature. Otherwise it reads the media item at the level the
' research engine asks for and hands it to the engine. The research is trimmed and sanitised
' before being wrapped in an ObjectResult, and any exception becomes a failed result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Research
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6

Partial Public Class ConnectionSr
	Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

	Public Async Function ReadResearchForMediaItem(mediaId As Integer, params As ResearchItemParams) As Task(Of objectresult(Of MediaItemResearch)) Implements IConnectionSr.ReadResearchForMediaItem
		___BRDebug.EnterMethod2(DebugMode.Services, "", "ReadResearchForMediaItem", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Research.vb", 17)

		Try
			'get appropriate remote connection
			Dim rCon As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			rCon.UpdateMessageReceivedDate()

			'return no results if we don't have any research engine set up
			If rCon.ResearchEngine Is Nothing Then Return New ObjectResult(Of MediaItemResearch)(New Exception(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ResearchNotAvailableForThisStationText))

			'see if we have schedule pro feature enabled for this station
			If Not Await rCon.MyriadDatabase.IsStationFeatureEnabledAsync(rCon.StationId,EnablerCodeFeaturesFlags.BasicScheduleControlFeatures) Then
				___BRDebug.Append("Does not have Schedule Pro feature",DebugMode.Services,DebugIndent.None)
				' Unlike the missing-engine case, which returns an exception, this refusal carries
				' only a FailMessage.
				Return New ObjectResult(Of MediaItemResearch) With {
					.FailMessage = Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ThisStationNotEnabledForScheduleProSoNotAbleToShowResearchInformationText
				}
			End If

			' The information level comes from the research engine, so the item is read with the
			' detail that engine needs.
			Dim mediaItem = Await rCon.MyriadDatabase.Media.ReadItemAsync(mediaId, rCon.StationId, rCon.ResearchEngine.GetMediaDesiredInformationLevel, True)
			' Stops before research when the read returned Nothing or a result with no item, and
			' passes the read result to the returned ObjectResult.
			If mediaItem?.Result Is Nothing Then Return New ObjectResult(Of MediaItemResearch)(mediaItem)
			Dim research = Await rCon.ResearchEngine.ResearchMediaItemAsync(mediaItem.Result, params, False, False)
			' When research is Nothing the trimming is skipped and a result wrapping Nothing is
			' returned; inside, the ?. chain hands Nothing to SanitiseMediaItem if any level is
			' missing.
			If research IsNot Nothing Then
				'remove media item view model from research so less data is transferred (we don't need it in the rem con)
				research.MediaItemViewModel = Nothing

				'sanitise remote media item
				RemoteEditEngine.SanitiseMediaItem(research?.MediaItemInfoViewModel?.MediaItemViewModel?.MediaItem, rCon.ClientSupportsMultipleAttributes)
			End If
			___BRDebug.Append2(___BRDebug.DebugMode, String.Format("Result: {0}", research?.ToString))
			Return New ObjectResult(Of MediaItemResearch)(research)
		Catch ex As Exception
			' Every exception lands here, whether from the connection lookup, the database or the
			' research engine, and is logged under the same message.
			___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New ObjectResult(Of MediaItemResearch)(ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Services, "", "ReadResearchForMediaItem", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Research.vb", 59)
		End Try
	End Function


End Class
