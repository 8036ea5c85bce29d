' Two SignalR hub methods let a remote client read one importer group's status from an
' AutoImporter instance, or tell that instance to start a group. Both take the same path: find the
' RemoteConnection for the caller's connection id, refresh its received date, and reject callers
' without the remote importer-group feature or without a login. They then resolve the importer's
' base URL through ReadAutoImporterOpenAPIValues and send an HTTP request through the shared
' HttpClient. HTTP failures are rethrown as HttpResponseException, caught by the enclosing Try,
' logged on the connection and returned to the client as a failed result rather than thrown.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports Microsoft.AspNet.SignalR
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)

#Region "Remote AutoImporter Management"

	'remote autoimporter management for when hosted in MRC
	'remote versions go to the AutoImporter directly
	'hosted versions go via the EngineManager
	Public Async Function GetAutoImporterGroupStatus(groupReference As Integer) As Task(Of ObjectResult(Of AutoImporterApplicationStatus.AutoImporterGroupStatus)) Implements IConnectionSr.GetAutoImporterGroupStatus
		___BRDebug.EnterMethod2()

		Try

			'new style, based on features
			Dim thisRemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			' The date is refreshed before any permission check, so rejected calls still count as
			' traffic from this connection.
			thisRemoteConnection.UpdateMessageReceivedDate()

			If Not thisRemoteConnection.CanRemoteManageImporterGroups Then
				___BRDebug.Append("Does not have CanRemoteManageImporterGroups feature")
				Return New ObjectResult(Of AutoImporterApplicationStatus.AutoImporterGroupStatus)(Nothing, RESStringResources.StationNotEnabledForRemoteAutoImporterManagementText)
			End If

			' A login needs both a directory database and user permissions; the ?. makes a missing
			' MyriadUser count as not logged in.
			If thisRemoteConnection.DirectoryDatabase Is Nothing OrElse thisRemoteConnection.MyriadUser?.DirectoryPermissions Is Nothing Then
				___BRDebug.Append("Not logged in")
				Return New ObjectResult(Of AutoImporterApplicationStatus.AutoImporterGroupStatus)(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
			End If

			Try

				Dim doReadAutoImporterOpenAPIValuesResult = Await ConnectionSr.ReadAutoImporterOpenAPIValues(groupReference)

				' A blank base URL means no usable endpoint was found, so the lookup result, with
				' its message, is passed straight back to the client.
				If String.IsNullOrWhiteSpace(doReadAutoImporterOpenAPIValuesResult?.Result.baseUrl) Then
					Return New ObjectResult(Of AutoImporterApplicationStatus.AutoImporterGroupStatus)(doReadAutoImporterOpenAPIValuesResult)
				End If

				' The status call takes no query string; the whole application status is fetched
				' and filtered locally below.
				Dim parameters As String = ""
				' The base URL is joined without a separator, so a base ending in "/" gives
				' ".../Application/GetStatus".
				Dim completeUri As String = $"{doReadAutoImporterOpenAPIValuesResult?.Result.baseUrl}Application/GetStatus{parameters}"

				Dim response As HttpResponseMessage

				Dim request As New HttpRequestMessage(HttpMethod.Get, completeUri)

				Try
					response = Await WebUtilitiesShared.SharedHttpClient.SendAsync(request)

					' A non-success status code throws HttpRequestException here, which the first
					' Catch handles.
					response.EnsureSuccessStatusCode()
					Dim applicationStatus = Await response.Content.ReadAsAsync(Of AutoImporterApplicationStatus)

					Dim output As AutoImporterApplicationStatus.AutoImporterGroupStatus = Nothing
					If applicationStatus?.Groups IsNot Nothing Then
						' The reply covers every group, and only the first group whose reference
						' equals groupReference is kept. If none matches, output stays Nothing and
						' is still wrapped and returned.
						output = applicationStatus.Groups.Where(Function(x) x.reference = groupReference).FirstOrDefault
					End If

					Return New ObjectResult(Of AutoImporterApplicationStatus.AutoImporterGroupStatus)(output)

				Catch ex As HttpRequestException
					Dim memo As String = ___BRDebug.ReportError($"reading the processed string from the AutoImporter instance", ex)
					' This exception is not sent to the client directly; the Catch around this
					' block catches it, logs it and converts it into a result.
					Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(memo)})

				Catch ex As Exception
					Dim memo As String = ___BRDebug.ReportError($"reading the processed string from the AutoImporter instance", ex, True)
					Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(memo)})
				End Try

			Catch ex As Exception
				' Every failure after the login checks ends here, including the
				' HttpResponseException rethrown above.
				thisRemoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToReadAutoImporterStatusValueText, ex.ToString))
				Return New ObjectResult(Of AutoImporterApplicationStatus.AutoImporterGroupStatus)("", ex)
			End Try

		Catch ex As Exception
			' The outermost Catch mainly covers failures before the inner Try, such as looking up
			' the connection, and reports them as a connection that could not be found.
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New ObjectResult(Of AutoImporterApplicationStatus.AutoImporterGroupStatus)("", ex)
		Finally
			' This pairs with EnterMethod2 on every path, including the early returns.
			___BRDebug.ExitMethod2()
		End Try
	End Function

	Public Async Function StartImporterGroup(groupReference As Integer) As Task(Of BooleanResult) Implements IConnectionSr.StartImporterGroup
		___BRDebug.EnterMethod2()

		Try

			'new style, based on features
			Dim thisRemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			thisRemoteConnection.UpdateMessageReceivedDate()

			If Not thisRemoteConnection.CanRemoteManageImporterGroups Then
				___BRDebug.Append("Does not have CanRemoteManageImporterGroups feature")
				Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteAutoImporterManagementText)
			End If

			If thisRemoteConnection.DirectoryDatabase Is Nothing OrElse thisRemoteConnection.MyriadUser?.DirectoryPermissions Is Nothing Then
				___BRDebug.Append("Not logged in")
				Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
			End If

			Try

				Dim doReadAutoImporterOpenAPIValuesResult = Await ConnectionSr.ReadAutoImporterOpenAPIValues(groupReference)

				' As with the status call, a blank base URL returns the lookup's own result
				' instead of sending a command.
				If String.IsNullOrWhiteSpace(doReadAutoImporterOpenAPIValuesResult?.Result.baseUrl) Then
					Return New BooleanResult(doReadAutoImporterOpenAPIValuesResult)
				End If

				' The invariant form keeps culture formatting out of the query; a groupReference
				' of 12 gives "?reference=12".
				Dim parameters As String = $"?reference={groupReference.ToInvariantString}"
				Dim completeUri As String = $"{doReadAutoImporterOpenAPIValuesResult?.Result.baseUrl}AutoImporter/StartImporterGroup{parameters}"

				Dim response As HttpResponseMessage

				' Starting a group is a POST, unlike the GET used for status.
				Dim request As New HttpRequestMessage(HttpMethod.Post, completeUri)

				Try
					response = Await WebUtilitiesShared.SharedHttpClient.SendAsync(request)

					response.EnsureSuccessStatusCode()
					' The AutoImporter's own BooleanResult is returned unchanged, so its success
					' flag and message reach the client as it sent them.
					Dim startResult = Await response.Content.ReadAsAsync(Of BooleanResult)

					Return startResult

				Catch ex As HttpRequestException
					Dim memo As String = ___BRDebug.ReportError($"reading the success/fail result from the AutoImporter instance", ex)
					Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(memo)})

				Catch ex As Exception
					Dim memo As String = ___BRDebug.ReportError($"reading the success/fail result from the AutoImporter instance", ex, True)
					Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(memo)})
				End Try

			Catch ex As Exception
				' This uses the command-failure text rather than the status-read text used in
				' GetAutoImporterGroupStatus.
				thisRemoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToSendCommandToAutoImporterValueText, ex.ToString))
				Return New BooleanResult("", ex)
			End Try

		Catch ex As Exception
			___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New BooleanResult("", ex)
		Finally
			___BRDebug.ExitMethod2()
		End Try
	End Function

#End Region

End Class
