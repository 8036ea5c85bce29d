' Serves two OCP requests from SignalR hub clients, each first resolving the caller's remote
' connection by its connection id and refreshing its last-message time. Both refuse with a
' localized message when no station is selected, the station lacks remote OCP management, or the
' user has no directory database or permissions, checked in that order. The tag list is read as
' raw text from a JSON file in the database data folder. String processing is forwarded as an HTTP
' POST to the OCP instance whose base URL is looked up per station. Failures are logged and handed
' back inside the StringResult.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Ocp
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Containers
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports Newtonsoft.Json

Partial Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements Core.IOcpSr

    Async Function GetOCPTagsList() As Task(Of StringResult) Implements IOcpSr.GetOCPTagsList
        Dim _remoteConnection As RemoteConnection

        Try
            ' If no connection is found and Nothing comes back, the next line throws and control
            ' lands in the outer handler below.
            _remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            _remoteConnection.UpdateMessageReceivedDate()

            ' A negative station id means no station is selected for this connection.
            If _remoteConnection.StationId < 0 Then
                Return New StringResult(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            End If
            If Not _remoteConnection.CanRemoteManageOcp Then Return New StringResult(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteOCPManagementText)
            If _remoteConnection.DirectoryDatabase Is Nothing OrElse _remoteConnection.MyriadUser?.DirectoryPermissions Is Nothing Then Return New StringResult(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)

            Try
                ' The file name is fixed and its contents are not parsed, so whatever text is
                ' stored passes straight to the client.
                Dim filePathName As String = IO.Path.Combine(_remoteConnection.MyriadDatabase.FileLocations.Data, "MyriadOCPv6Tags.json")

                Return New StringResult(IO.File.ReadAllText(filePathName))
            Catch ex As Exception
                ' The full exception goes only to the local log; the client receives just a
                ' generic not-found-or-unreadable message.
                _remoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToReadOCPTagsListValueText, ex.ToString), AppLogItemStruct.SourceTypeEnum.Local, RemoteLogging.LoggingLevelEnum.Normal)

                Return New StringResult(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FileWasNotFoundOrCouldNotBeReadText)
            End Try
        Catch ex As Exception
            ' Reached for lookup failures and for anything escaping the inner handler.
            ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

            Return New StringResult(Nothing, ex)
        End Try
    End Function

    Async Function OCPProcessString(ByVal stationId As Integer, ByVal stringEncoding As OcpStringEncodingEnum, str As String) As Task(Of StringResult) Implements IOcpSr.OCPProcessString
        Dim _remoteConnection As RemoteConnection

        Try
            _remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            _remoteConnection.UpdateMessageReceivedDate()

            ' A negative argument falls back to the connection's own station; for example, -1 with
            ' connection station 3 processes for station 3, and if both are negative the call
            ' stops here.
            If stationId < 0 Then stationId = _remoteConnection.StationId
            If stationId < 0 Then Return New StringResult(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            If Not _remoteConnection.CanRemoteManageOcp Then Return New StringResult(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteOCPManagementText)
            If _remoteConnection.DirectoryDatabase Is Nothing OrElse _remoteConnection.MyriadUser?.DirectoryPermissions Is Nothing Then Return New StringResult(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)

            Try
                ' get the baseurl of the actual server
                Dim readOCPValues = Await ReadOCPOpenAPIValues(stationId)

                ' With no usable base URL the lookup result is wrapped and returned, so its
                ' outcome reaches the caller instead of a request being sent.
                If String.IsNullOrWhiteSpace(readOCPValues?.Result.baseUrl) Then Return New StringResult(readOCPValues)

                Const v6ApiController As String = "Station/"
                Const method = "ProcessString"
                ' For station 3 and str "a b" this gives ?stationId=3&stringEncoding=<enum
                ' name>&str=a+b; a null str is sent as empty.
                Dim parameters = $"?stationId={stationId.ToInvariantString}&stringEncoding={stringEncoding}&str={WebUtility.UrlEncode(If(str, ""))}"
                ' The base URL is concatenated directly, so it must end with a slash for
                ' "Station/" to join correctly.
                Dim uri = $"{readOCPValues?.Result.baseUrl}{v6ApiController}{method}{parameters}"
                Dim _message = New HttpRequestMessage(HttpMethod.Post, uri)

                Try
                    Dim response = Await WebUtilitiesShared.SharedHttpClient.SendAsync(_message)

                    ' A non-success status throws here so it is handled by the catch below.
                    response.EnsureSuccessStatusCode()

                    ' The body is deserialized as a JSON string, not read as raw text.
                    Dim retStr As String = Await response.Content.ReadAsAsync(Of String)()

                    Return New StringResult(retStr)
                Catch ex As Exception
                    ' The HttpResponseException thrown next is caught by the enclosing Catch,
                    ' which logs it and returns it in the result.
                    Dim errorMessage = ReportError(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingProcessedStringFromOCPInstanceText, ex, True, False)

                    ' here we get to see if any http errors occured
                    Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(errorMessage)})
                End Try
            Catch ex As Exception
                _remoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToReadOCPAvailableOutputTypesValueText, ex.ToString), AppLogItemStruct.SourceTypeEnum.Local, RemoteLogging.LoggingLevelEnum.Normal)

                ' Unlike the tag list, these failures return an empty string, not Nothing,
                ' alongside the exception.
                Return New StringResult("", ex)
            End Try
        Catch ex As Exception
            ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

            Return New StringResult("", ex)
        End Try
    End Function

End Class
