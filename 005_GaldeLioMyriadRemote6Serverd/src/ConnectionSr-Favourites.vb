' SignalR hub methods that serve remote clients for favourites sets, AI voice models and log item
' chain types. Each method looks up the caller's remote connection from the SignalR connection id
' and stamps the time a message was received. It then checks the login, feature or edit permission
' and delegates to the connection, a generator or the playout log. Failures come back as a failed
' ObjectResult or BooleanResult carrying a message or the exception, rather than being thrown to
' the client. Favourites are created on first read and kept on the connection for later calls.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6.Scheduler
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.StationSettings
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Schedule
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)
	Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr, GaldeLio.MyriadPlayoutCore6.ICredentialsSr, GaldeLio.MyriadRemote6.Core.IDatabaseSr, GaldeLio.MyriadRemote6.Core.IFavouritesSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, GaldeLio.MyriadNewsDatabaseCore6.INewsSr6, GaldeLio.MyriadRemote6.Core.IOcpSr, GaldeLio.MyriadRemote6.Core.IPlayHistorySr, GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, GaldeLio.MyriadRemote6.Core.IReportsSr, GaldeLio.MyriadRemote6.Core.IAnalysisSr, GaldeLio.MyriadRemote6.Core.ISessionSr, GaldeLio.MyriadPlayoutCore6.IStationSr, GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr, GaldeLio.MyriadRemote6.Core.IConnectionSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr, GaldeLio.MyriadRemote6.Core.IImporterGroupsSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr, GaldeLio.MyriadRemote6.Core.ISecuritySr

#Region "Favourites"

	''' <summary>
	''' Returns one of the connection's favourites set lists, chosen by setsType, creating the
	''' favourites model first if this connection has none yet.
	''' </summary>
	Public Async Function ReadFavouritesSetsList(setsType As FavouritesTypeEnum) As Task(Of ObjectResult(Of FavouritesSetList)) Implements IFavouritesSr.ReadFavouritesSetsList
		___BRDebug.EnterMethod2(DebugMode.Normal, "", "ReadFavouritesSetsList", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Favourites.vb", 17)
		Try
			' If the lookup throws, or returns Nothing so that the next line fails, the Catch
			' below turns it into a failed result carrying the exception.
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			' Both the directory database and the user's directory permissions must be present;
			' the ?. means a missing user is also treated as not logged in.
			If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
				___BRDebug.Append("Not logged in", DebugMode.Normal, DebugIndent.None)
				Return New ObjectResult(Of FavouritesSetList)(Nothing, My.Resources.GeneralResources.NotLoggedInText)
			End If

			' Initialisation runs only while Favourites is Nothing, so later calls on the same
			' connection reuse the stored model. A Nothing result gets a generic failure text,
			' while a False result passes on the initialiser's own fail message and exception.
			If connection.Favourites Is Nothing Then
				Dim initResult = Await connection.InitialiseFavouritesAsync()
				If initResult Is Nothing Then
					___BRDebug.Append("InitialiseFavouritesAsync returned nothing", DebugMode.Normal, DebugIndent.None)
					Return New ObjectResult(Of FavouritesSetList)(Nothing, My.Resources.PlayoutStringResources.FailedToInitialiseFavouritesErrorText)
				End If
				If Not initResult.Result Then
					___BRDebug.Append("InitialiseFavouritesAsync returned false: " & initResult.ToString, DebugMode.Normal, DebugIndent.None)
					Return New ObjectResult(Of FavouritesSetList)(initResult.FailMessage, initResult.Exception)
				End If
			End If
			Dim favouritesModel = connection.Favourites
			' Personal and Shared lists are passed through without a Nothing check. Network is the
			' only type whose absence is reported as a failure, through a result that has only
			' FailMessage set.
			Select Case setsType
				Case FavouritesTypeEnum.Personal : Return New ObjectResult(Of FavouritesSetList)(favouritesModel.PersonalSets)
				Case FavouritesTypeEnum.Shared : Return New ObjectResult(Of FavouritesSetList)(favouritesModel.SharedSets)
				Case FavouritesTypeEnum.Network
					If favouritesModel.NetworkSets Is Nothing Then
						___BRDebug.Append("No Network Sets available", DebugMode.Normal, DebugIndent.None)
						Return New ObjectResult(Of FavouritesSetList) With {.FailMessage=My.Resources.PlayoutStringResources.NoNetworkSetsAvailableText}
					End If
					Return New ObjectResult(Of FavouritesSetList)(favouritesModel.NetworkSets)
				' Reached for any enum value other than the three handled cases, such as an
				' integer cast to FavouritesTypeEnum.
				Case Else
					___BRDebug.Append("Unknown Set Type", DebugMode.Normal, DebugIndent.None)
					Return New ObjectResult(Of FavouritesSetList)(Nothing, My.Resources.PlayoutStringResources.NotAValidSetTypeText)
			End Select
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of FavouritesSetList)(ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Normal, "", "ReadFavouritesSetsList", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Favourites.vb", 78)
		End Try
	End Function


#End Region

#Region "Voice Tracks"

	''' <summary>
	''' Lists the AI voice models for a station. It does this only when the station has the AI voice
	''' links feature and a voice link generator can be built from the given settings.
	''' </summary>
	Public Async Function GetAvailableVoiceModels(stationId As Integer, settings As AiVoiceLinkSettingsClass, forceRefresh As Boolean) As Task(Of ObjectResult(Of List(Of VoiceModel))) Implements IVoiceTracksSr.GetAvailableVoiceModels
		___BRDebug.EnterMethod2(DebugMode.Normal, "stationId" & stationId, "GetAvailableVoiceModels", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-VoiceTracks.vb", 107)
		Try
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			' A negative id means the connection's current station; for example, -1 becomes
			' connection.StationId, while 0 is kept as given.
			If stationId < 0 Then
				stationId = connection.StationId
			End If

			' The feature check runs before the factory call, so a station without the feature
			' never gets a generator created.
			If Not Await connection.MyriadDatabase.IsStationFeatureEnabledAsync(stationId, EnablerCodeFeaturesFlags.AiVoiceLinks) Then
				___BRDebug.Append("Does not have Schedule AI Voice Link feature", DebugMode.Normal, DebugIndent.None)
				Return New ObjectResult(Of List(Of VoiceModel)) With {.FailMessage=My.Resources.PlayoutStringResources.ThisStationIsNotEnabledForAIVoiceLinksText}
			End If

			Dim generator = AiVoiceLinkGeneratorFactory.GetVoiceLinkGenerator(connection.MyriadDatabase, stationId, settings)
			' Nothing from the factory is reported as a voice link provider that is not
			' configured.
			If generator Is Nothing Then
				___BRDebug.ExitMethod2(DebugMode.Normal, "No voice link generator created", "GetAvailableVoiceModels", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-VoiceTracks.vb", 125)
				Return New ObjectResult(Of List(Of VoiceModel))(Nothing, My.Resources.PlayoutStringResources.VoiceLinkProviderNotConfiguredText)
			End If

			' The generator's result, success or failure, goes back to the client unchanged, with
			' forceRefresh passed straight through.
			Return Await generator.GetAvailableVoiceModelsAsync(forceRefresh, connection.MyriadDatabase.DatabaseName, stationId)
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New ObjectResult(Of List(Of VoiceModel))(ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Normal, "", "GetAvailableVoiceModels", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-VoiceTracks.vb", 136)
		End Try
	End Function

#End Region

#Region "Log"

	''' <summary>
	''' Changes the chain type of one log item after checking that the user may edit the hour the
	''' item belongs to.
	''' </summary>
	Public Async Function SetLogItemChainTypeAsync(stationId As Integer, itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult) Implements MyriadPlayoutCore6.Connections.RES.ILogSr.SetLogItemChainTypeAsync
		___BRDebug.EnterMethod2(DebugMode.Normal, "stationId" & stationId, "SetLogItemChainTypeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1550)
		Try
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			With connection
				.UpdateMessageReceivedDate()

				' Counts as on-air controller only when a playout remote manager client exists and
				' reports itself as controller.
				Dim isOnAirController = connection.PlayoutRemoteManagerClient IsNot Nothing AndAlso connection.PlayoutRemoteManagerClient.IsOnAirController
				' Resolves a negative id to the connection's station, just for the permission
				' check; the playout log lookup below receives the original stationId.
				Dim editStationId As Integer = If(stationId < 0, .StationId, stationId)
				' The hour is taken from the item's sequence base as a UTC date time. Any result
				' other than CanEdit rejects the request before anything is written to the log or
				' changed.
				If PlayoutCoreShared.CanEditHourResult(.MyriadUser, .MyriadDatabase?.DatabaseName, editStationId, isOnAirController, LogItemSequence.GetUtcDateTimeFromSequenceBase(itemSequence.SequenceBase), True) <> PlayoutCoreShared.CanEditHourResultEnum.CanEdit Then
					___BRDebug.ExitMethod2(DebugMode.Normal, "User does not have can permission to edit the scheduled hour", "SetLogItemChainTypeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1567)
					Return New BooleanResult(False, My.Resources.PlayoutStringResources.UserDoesNotHavePermissionsToEditTheScheduledHourText)
				End If

				' The entry is written before the change is attempted, so it appears even if
				' SetItemChainTypeAsync then returns False.
				.AddToLog(String.Format(My.Resources.PlayoutStringResources.SettingLogItemsChainTypeToValueText, newChainType), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Information)

				' The Boolean from the playout log becomes the BooleanResult, with no fail message
				' when it is False.
				Dim result As Boolean = Await GetPlayoutLog(stationId).SetItemChainTypeAsync(itemSequence, newChainType, True)
				Return New BooleanResult(result)
			End With
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(False, ex)
		Finally
			___BRDebug.ExitMethod2(DebugMode.Normal, "", "SetLogItemChainTypeAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 1587)
		End Try
	End Function

#End Region


End Class
