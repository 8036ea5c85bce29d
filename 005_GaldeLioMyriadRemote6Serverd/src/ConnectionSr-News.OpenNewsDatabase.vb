' Serves a remote client's hub calls to open the news database and to read note types. Both
' methods find the caller's RemoteConnection from the SignalR connection id and mark that a
' message was received. Neither throws to the client: failures come back as failed result objects.
' OpenNewsDatabase runs its gates in a fixed order (server settings, user permission, station
' features, then concurrent-user limits) before opening the database, loading its lookup lists and
' joining the "News" group.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core.News
Imports OpenNewsDatabaseResult = GaldeLio.MyriadRemote6.Core.News.INewsSr.OpenNewsDatabaseResult
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Client

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)


#Region "Connection"

	''' <summary>
	''' OpenNewsDatabase
	''' </summary>
	''' <param name="dbName">Replaced by the news database name from the server settings</param>
	''' Checks the settings, permissions, station features and user limits, then opens the news database for this connection.
	Public Async Function OpenNewsDatabase(ByVal dbName As String) As Task(Of OpenNewsDatabaseResult)
		Debug.EnterMethod("dbName:" & dbName)

		If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
			Debug.ExitMethod("News database access disabled")
			Return New OpenNewsDatabaseResult(False, My.Resources.PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
		End If

		' The caller's argument is overwritten here, so it only shows up in the entry log line;
		' the configured name is always used.
		dbName = My.Application.RemoteEditServerSettings.NewsDatabaseName

		If String.IsNullOrWhiteSpace(dbName) Then
			Debug.ExitMethod("No dbName")
			Return New OpenNewsDatabaseResult(False, My.Resources.DatabaseResources.NoDatabaseNameSpecifiedFailureText)
		End If

		Try
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			Dim defaultedStationId As Integer

			' Comparing with True means a Nothing anywhere in this null-conditional chain counts
			' as no permission.
			If Not Equals(connection.MyriadDatabase?.CurrentUser?.MyriadPermissions?.News?.CanUseMyriadNews, True) Then
				Return New OpenNewsDatabaseResult(False, My.Resources.PlayoutStringResources.NoPermissionsToUseMyriadAnywhereNewsText)
			End If

			connection.UpdateMessageReceivedDate()

			Dim allStations = Await connection.MyriadDatabase.ReadAllFeaturesEnabledStationsAsync(StationInfo.StationTypeEnum.All, EnablerCodeFeaturesFlags.MyriadNews, True)
			' If no news-enabled stations are returned, defaultedStationId keeps its default of 0.
			If allStations?.Count > 0 Then
				' The current station is kept only if it is non-negative and still in the
				' news-enabled list. For example, StationId -1 falls through to the first listed
				' station.
				If connection.StationId >= 0 AndAlso allStations.Any(Function(s) s.StationId = connection.StationId) Then
					'Keep existing station
					defaultedStationId = connection.StationId
				Else
					'Use first active station
					defaultedStationId = allStations.FirstOrDefault.StationId
				End If
			End If

			Dim se = Await connection.MyriadDatabase.ReadStationEnablerCodeAsync(defaultedStationId, False, False, True)

			' The feature check below comes after this update, so it reflects the enabler code of
			' the station chosen above.
			connection.UpdateConnectionEnabledFeatures(se)

			If Not connection.CanRemoteAccessMyriadNews Then
				Debug.Append("Does not have Myriad News feature")
				Return New OpenNewsDatabaseResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
			End If

			'Get number of existing connections with news
			Dim newsConnections As List(Of RemoteConnection) = RemoteEditEngine.Current.ActiveConnections.Where(Function(c) c.MyriadNewsDatabase IsNot Nothing).ToList
			' Limits are checked only when some connection already has a news database open, so
			' the first news user on the server skips both checks.
			If newsConnections IsNot Nothing AndAlso newsConnections.Count > 0 Then
				Dim maxNewsConcurrentUsers = connection.MyriadNewsMaxConcurrentUsers
				Dim existingUsers = newsConnections.Where(Function(c) Equals(c.MyriadUser.LoginName, connection.MyriadUser.LoginName)).ToList

				' This global limit counts every news connection, not just this user's. With a
				' maximum of 3 and 3 open, the caller is refused. If the caller already holds some
				' of those sessions, their ids and start times are returned so the client can show
				' where the user is connected.
				If newsConnections.Count >= maxNewsConcurrentUsers Then
					connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.UserCannotAccessMyriadNewsTooManyExistingUsersText, connection.MyriadUser.LoginName, newsConnections.Count, maxNewsConcurrentUsers), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
					Dim metricProperties As New Dictionary(Of String, String) From {
					{"allNewsConnectionsCount", ToInvariantString(newsConnections.Count)},
					{"maxNewsConcurrentUsers", ToInvariantString(maxNewsConcurrentUsers)},
					{"thisUserExistingConnectionsCount", CStr(existingUsers.Count)}
					}
					_Metrics.TrackEvent("OpenNewsDatabase.RejectedTooManyUsers", metricProperties, Nothing)

					If existingUsers.Any Then
						Return New OpenNewsDatabaseResult(False, My.Resources.PlayoutStringResources.AlreadyConnectedInOtherLocationsText) With {.ActiveUserLocations = (From a In existingUsers Select New INewsSr.ActiveUserLocations With {.SessionId = a.SessionId, .SessionStartUtc = a.ConnectDateTimeUtc}).ToList}
					Else
						Return New OpenNewsDatabaseResult(False, My.Resources.PlayoutStringResources.TooManyUsersLoggedIntoMyriadNewsText)
					End If

				End If

				Dim maxSessions = connection.MyriadNewsUserMaxSessions
				' This per-user limit compares the caller's login against open news sessions. With
				' a maximum of 1 and one existing session for that login, the request is refused.
				If existingUsers.Count >= maxSessions Then
					connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.UserValueUsingMyriadNewsInOtherLocationsText, connection.MyriadUser.LoginName, existingUsers.Count, maxSessions), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
					Dim metricProperties As New Dictionary(Of String, String) From {
					{"existingUserConnectionsCount", ToInvariantString(existingUsers.Count)},
					{"maxNewsConnectionsPerUser", ToInvariantString(maxSessions)}
					}
					_Metrics.TrackEvent("OpenNewsDatabase.RejectedTooManyPerUserSessions", metricProperties, Nothing)

					Return New OpenNewsDatabaseResult(False, My.Resources.PlayoutStringResources.AlreadyConnectedInOtherLocationsText) With {.ActiveUserLocations = (From a In existingUsers Select New INewsSr.ActiveUserLocations With {.SessionId = a.SessionId, .SessionStartUtc = a.ConnectDateTimeUtc}).ToList}

				End If
			End If

			' The connection does the actual open. The gates above only decide whether it is
			' attempted.
			Dim result = Await connection.OpenNewsDatabase(dbName)

			If result?.Result Then

				Dim db = connection.MyriadNewsDatabase

				' The four lookup lists load concurrently, and all must finish before the group
				' join. A failure in any of them goes to the outer Catch and is returned as a
				' failed result.
				Await Task.WhenAll(db.ReadStoryCategoriesAsync(),
				   db.ReadStoryPrioritiesAsync(),
				   db.ReadSendToLocationsAsync(),
				   db.ReadBulletinCategoriesAsync)

				' A failed group join is ignored, so the database stays open and the result still
				' reports success.
				Try
					' Finally, add this connection to the News group.
					Await Groups.Add(Context.ConnectionId, "News")

				Catch ex As Exception

				End Try

			End If

			Debug.Append($"Result: {result}")
			' The station returned is the connection's own StationId.
			Return New OpenNewsDatabaseResult(result.Result, result.Exception) With {.FailMessage = result.FailMessage, .OpenStationId = connection.StationId}

		Catch ex As Exception
			' Every exception in this block is logged with the same connection-not-found text,
			' whatever its cause.
			Debug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New OpenNewsDatabaseResult(False, ex)
		Finally
			Debug.ExitMethod
		End Try

	End Function


#End Region

#Region "Media"

	''' <summary>
	''' Reads the note types through the caller's main database and wraps them in an ObjectResult.
	''' </summary>
	Public Async Function ReadNoteTypes() As Task(Of ObjectResult(Of List(Of NoteType))) Implements IMediaSr.ReadNoteTypes
		Debug.EnterMethod

		Try
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

			connection.UpdateMessageReceivedDate()

			Dim types = Await connection.MyriadDatabase.ReadNoteTypesAsync
			Return New ObjectResult(Of List(Of NoteType))(types)

		Catch ex As Exception
			Debug.ReportError(Nothing, "couldn't find connection", ex)
			' Any failure, including a failed connection lookup, comes back as an ObjectResult
			' holding the exception.
			Return New ObjectResult(Of List(Of NoteType))(ex)
		Finally
			Debug.ExitMethod
		End Try

	End Function

#End Region

End Class
