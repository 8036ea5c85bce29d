' Relays a SignalR client's OCP requests to the station's OCP web API and returns the reply as a
' result object. Each method finds the caller's remote connection from the SignalR connection id,
' refreshes its last-message date, and checks the station, the OCP feature and the login before
' any network call. It then reads the OCP base URL through ReadOCPOpenAPIValues, builds a
' query-string URL and sends it through the shared HttpClient. Any failure in that exchange is
' reported and rethrown, then caught by the enclosing handler, which logs it to the connection and
' returns an error result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports System.Web.Http
Imports System.Net.Http
Imports Newtonsoft.Json
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Partial Public Class ConnectionSr
	Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
	Implements IConnectionSr, IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, MyriadTasks.ITasksSr, IDirectorySr, IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr

#Region "Public Methods"

	Public Async Function GetOCPCurrentInfo(ByVal stationId As Integer, ByVal allItems As Boolean) As Task(Of ObjectResult(Of OcpCurrentInfo)) Implements IOcpSr.GetOCPCurrentInfo

		Debug_EnterMethod()

		Try

			'try and find the connection for this collection of messages...
			Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

			Call remoteConnection.UpdateMessageReceivedDate()

			' A negative stationId means "use the connection's station": -1 becomes
			' remoteConnection.StationId, and if that is also negative the call ends with the
			' no-station message.
			If stationId < 0 Then stationId = remoteConnection.StationId
			If stationId < 0 Then
				Debug_Append(My.Resources.DatabaseResources.NoStationSelectedText)
				Return New ObjectResult(Of OcpCurrentInfo)(Nothing, My.Resources.DatabaseResources.NoStationSelectedText)
			End If

			If remoteConnection.CanRemoteManageOcp = False Then
				Dim message = "Does not have CanRemoteManageOcp feature"
				Debug_Append(message)
				Return New ObjectResult(Of OcpCurrentInfo)(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteOCPManagementText)
			End If

			' Because of the null-conditional, a missing MyriadUser makes the whole expression
			' Nothing, so it is treated as not logged in.
			If remoteConnection.DirectoryDatabase Is Nothing OrElse remoteConnection.MyriadUser?.DirectoryPermissions Is Nothing Then
				Dim message = "Not logged in"
				Debug_Append(message)
				Return New ObjectResult(Of OcpCurrentInfo)(Nothing, My.Resources.GeneralResources.NotLoggedInText)
			End If

			Try

				Dim valueResult = Await ReadOCPOpenAPIValues(stationId)

				' Also true when valueResult itself is Nothing. Wrapping valueResult passes on
				' whatever message it carries.
				If String.IsNullOrWhiteSpace(valueResult?.Result.baseUrl) Then
					Return New ObjectResult(Of OcpCurrentInfo)(valueResult)
				End If

				'set parameter
				Dim parameters As String = $"?stationId={stationId.ToInvariantString()}&allItems={allItems}"

				' baseUrl is joined with no separator, so it must end with a slash: a base of X/
				' with station 3 and allItems True gives
				' X/Station/GetCurrentInfo?stationId=3&allItems=True.
				Dim callURL As String = $"{valueResult?.Result.baseUrl}Station/GetCurrentInfo{parameters}"

				'set up the message to send
				Dim reqMessage = New HttpRequestMessage(HttpMethod.Get, callURL)

				Dim replyMsg As HttpResponseMessage
				Try

					replyMsg = Await WebUtilitiesShared.SharedHttpClient.SendAsync(reqMessage)

					' Throws on any non-success status, so an error body is never parsed as
					' OcpCurrentInfo.
					replyMsg.EnsureSuccessStatusCode()

					'the returned info from OCP
					Dim ocpInfo = Await replyMsg.Content.ReadAsAsync(Of OcpCurrentInfo)()
					Return New ObjectResult(Of OcpCurrentInfo)(ocpInfo)

				Catch ex As Exception
					'give log response to core app for logging purposes

					Dim errorMessage = Debug_ReportError("reading the processed string from the OCP instance", ex, True)
					' The middle Catch below catches this exception, so the hub caller gets an
					' error ObjectResult, not an HTTP 500.
					Throw New HttpResponseException(New HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New StringContent(errorMessage)})

				End Try


			Catch ex As Exception
				' Logged on the caller's connection with the full exception text.
				remoteConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.FailedToReadOCPAvailableOutputTypesValueText, ex.ToString))
				Return New ObjectResult(Of OcpCurrentInfo)("", ex)
			End Try

		Catch ex As Exception
			' Reached for exceptions raised during the connection lookup or the checks above,
			' which are reported under the could-not-find-connection message.
			Debug_ReportError(vbNullString, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New ObjectResult(Of OcpCurrentInfo)("", ex)
		Finally
			' Runs on every return and exception path, so it always pairs with Debug_EnterMethod.
			Debug_ExitMethod()
		End Try

	End Function

	''' <summary>
	''' Takes the same path as GetOCPCurrentInfo, but sends a POST to Station/UpdateOutputs with
	''' forceUpdate and reads a Boolean from the reply.
	''' </summary>
	Public Async Function UpdateOCPOutputs(ByVal stationId As Integer, ByVal forceUpdate As Boolean) As Task(Of BooleanResult) Implements IOcpSr.UpdateOCPOutputs

		Debug_EnterMethod()

		Try

			'try and find the connection for this collection of messages...
			Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

			Call remoteConnection.UpdateMessageReceivedDate()

			If stationId < 0 Then stationId = remoteConnection.StationId
			If stationId < 0 Then
				Debug_Append(My.Resources.DatabaseResources.NoStationSelectedText)
				Return New BooleanResult(False, My.Resources.DatabaseResources.NoStationSelectedText)
			End If

			If remoteConnection.CanRemoteManageOcp = False Then
				Dim message = "Does not have CanRemoteManageOcp feature"
				Debug_Append(message)
				Return New BooleanResult(False, My.Resources.RESStringResources.StationNotEnabledForRemoteOCPManagementText)
			End If

			If remoteConnection.DirectoryDatabase Is Nothing OrElse remoteConnection.MyriadUser?.DirectoryPermissions Is Nothing Then
				Dim message = "Not logged in"
				Debug_Append(message)
				Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
			End If

			Try

				Dim valueResult = Await ReadOCPOpenAPIValues(stationId)

				' With no base URL the OCP call is skipped, and valueResult is turned into a
				' BooleanResult.
				If String.IsNullOrWhiteSpace(valueResult?.Result.baseUrl) Then
					Return New BooleanResult(valueResult)
				End If

				'set parameter
				Dim parameters As String = $"?stationId={stationId.ToInvariantString()}&forceUpdate={forceUpdate}"

				' As above, baseUrl must end with a slash. forceUpdate is written as True or
				' False.
				Dim callURL As String = $"{valueResult?.Result.baseUrl}Station/UpdateOutputs{parameters}"

				'set up the message to send
				Dim reqMessage = New HttpRequestMessage(HttpMethod.Post, callURL)

				Dim replyMsg As HttpResponseMessage
				Try

					replyMsg = Await WebUtilitiesShared.SharedHttpClient.SendAsync(reqMessage)

					' A failure status throws here, before the body is read as a Boolean.
					replyMsg.EnsureSuccessStatusCode()

					'the returned result from OCP
					Dim success = Await replyMsg.Content.ReadAsAsync(Of Boolean)()
					' The Boolean comes from OCP itself, so a reply of False still counts as a
					' completed call.
					Return New BooleanResult(success)

				Catch ex As Exception
					'give log response to core app for logging purposes

					Dim errorMessage = Debug_ReportError("reading the processed string from the OCP instance", ex, True)
					' Caught by the middle Catch, which logs it and returns a failed
					' BooleanResult.
					Throw New HttpResponseException(New HttpResponseMessage(System.Net.HttpStatusCode.InternalServerError) With {.Content = New StringContent(errorMessage)})

				End Try


			Catch ex As Exception
				' The update-outputs failure text is used here, unlike the one in
				' GetOCPCurrentInfo.
				remoteConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.FailedToSendNoticeToUpdateOutputsValueText, ex.ToString))
				Return New BooleanResult("", ex)
			End Try

		Catch ex As Exception
			Debug_ReportError(vbNullString, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New BooleanResult("", ex)
		Finally
			Debug_ExitMethod()
		End Try

	End Function

#End Region


End Class
