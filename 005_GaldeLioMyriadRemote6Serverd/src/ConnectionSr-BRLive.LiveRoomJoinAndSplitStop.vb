' Two hub methods that relay a remote user's request to a playout location they have already
' opened. Both first look up the caller's remote connection by its SignalR connection id. The
' first method checks the user's permissions and the location's live-room registration. It then
' posts a short-lived studio invitation to the live room API and returns that API's response text.
' The second method forwards a request to split player stop events to the playout location's hub
' and returns the location's result.
#If (PLAYOUT Or RESLIVE) Then
Imports System.Net.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)

  ''' <summary>
  ''' Gets the parameters required to join the current live room for this server
  ''' </summary>
  Public Async Function GetLiveRoomJoinParametersForLocation(invitationType As String) As _
    Task(Of StringResult) Implements IConnectionSr.GetLiveRoomJoinParametersForLocation
    Try
      If String.IsNullOrWhiteSpace(invitationType) Then _
        invitationType = GeneralPermissions.MyriadAnywhereLiveRoleEnum.None.ToString
      Dim resolvedPermissionsType As GeneralPermissions.MyriadAnywhereLiveRoleEnum = GeneralPermissions.MyriadAnywhereLiveRoleEnum.None
      ' If parsing fails, TryParse sets the result to the enum's default value. A numeric string
      ' parses even if it names no defined member.
      Enum.TryParse(invitationType, True, resolvedPermissionsType)

      ' Any failure from here on, such as an unknown session, is caught by the outer handler and
      ' reported as a connection error.
      Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      If RemoteConnection.PlayoutRemoteManagerClient Is Nothing Then
        Debug("not connected to a Myriad Location")
        Return New StringResult(PlayoutStringResources.NotConnectedToMyriadLocationForStudioControlText)
      End If

      Dim LocationId = RemoteConnection.PlayoutRemoteLocationId
      Dim OnAirController = False
      Dim PlayoutManagerClient = RemoteConnection.PlayoutRemoteManagerClient
      If PlayoutManagerClient IsNot Nothing AndAlso PlayoutManagerClient.IsOnAirController Then _
        OnAirController = True

      RemoteConnection.AddToLog(String.Format(PlayoutStringResources.RequestToJoinLiveRoomForLocationValueText, LocationId, invitationType))

      Dim Parameters As Dictionary(Of String, String) = New Dictionary(Of String, String)
      Parameters.Add("locationId", LocationId)
      Parameters.Add("invitationType", invitationType)
      ' This records the requested role before it is capped further down, so metrics show what was
      ' asked for, not what was granted.
      Parameters.Add("resolvedInvitationType", resolvedPermissionsType)
      _Metrics.TrackEvent("GetLiveRoomJoinParametersForLocation", Parameters)

      RemoteConnection.UpdateMessageReceivedDate()

      If RemoteConnection.MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New StringResult(RESStringResources.NoSecurityInfoText)
      ' System accounts skip the remote and live-room permission flags. They still need permission
      ' info, because the null check above returns first.
      If Not RemoteConnection.MyriadUser.MyriadPermissions.General.CanUsePlayoutRemote _
         OrElse Not RemoteConnection.MyriadUser.MyriadPermissions.General.CanUseMyriadAnywhereLive Then
        If Not RemoteConnection.MyriadUser.IsSystemAccount Then
          Return New StringResult(RESStringResources.UserNoPermissionToConnectText)
        End If
      End If

      If Not CanEditCurrentScheduledLogHour(RemoteConnection.StationId, True, True).Result Then
        Return New StringResult(PlayoutStringResources.NoPermissionToConnectToStudioRoomForCurrentHourContactSysAdminText)
      End If

      ' The comparison uses the enum's ordering. A requested role that ranks above the user's own
      ' role is lowered to the user's role, so an invitation never exceeds it.
      If resolvedPermissionsType > RemoteConnection.MyriadUser.MyriadPermissions.General.MyriadAnywhereLiveRole Then resolvedPermissionsType = RemoteConnection.MyriadUser.MyriadPermissions.General.MyriadAnywhereLiveRole
      Dim MyriadDatabase = RemoteConnection.MyriadDatabase
      If MyriadDatabase Is Nothing Then Return New StringResult(RESStringResources.NoOpenStationDatabaseText)

      Dim LocationInfo = Await MyriadDatabase.ReadLocationInfoAsync(LocationId)
      If LocationInfo Is Nothing Then
        Return New StringResult(RESStringResources.LocationCouldNotBeReadText)
      End If
      ' A location needs both a room id and a studio key. The id goes into the URL and the key is
      ' sent as the request token.
      If String.IsNullOrWhiteSpace(LocationInfo.LiveRoomId) Then _
         Return New StringResult(PlayoutStringResources.LocationHasNotBeenConnectedToALiveRoomText)
      If String.IsNullOrWhiteSpace(LocationInfo.LiveStudioKey) Then _
         Return New StringResult(PlayoutStringResources.LocationHasNotNotBeenCorrectlyRegisteredWithTheLiveRoomText)

      Dim url As String = $"{GarnoBex.ApiServerBaseUrl}/api/v1/station/0/live/room/{LocationInfo.LiveRoomId}/invite"

      Dim obj As New RoomInviteRequest With {.token = LocationInfo.LiveStudioKey, .type = "studio", .isOnAir = OnAirController}
      ' The invitation is valid from five minutes before to five minutes after the current UTC
      ' time, a ten-minute window around the request.
      obj.invitation = New Invitation With {.type = resolvedPermissionsType.ToString.ToLower, .userName = RemoteConnection.MyriadUser.LoginName, .validFrom = DateTime.UtcNow.AddMinutes(-5), .validTo = DateTime.UtcNow.AddMinutes(5)}
      Dim content As StringContent = New StringContent(JsonConvert.SerializeObject(obj), System.Text.Encoding.UTF8, "application/json")

      Try
        Dim ResponseMessage = Await WebUtilitiesShared.SharedHttpClient.PostAsync(url, content)
        If ResponseMessage Is Nothing Then
          Debug($"No response received from URL '{url}'")
          Return New StringResult(PlayoutStringResources.InviteToJoinTheRoomDidNotGetAResponseText)
        ElseIf ResponseMessage.IsSuccessStatusCode = False Then
          Dim resultText As String = $"{ResponseMessage.ReasonPhrase} ({CInt(ResponseMessage.StatusCode)})"
          Try
            Dim JsonResponse As String = Await ResponseMessage.Content.ReadAsStringAsync
            ' This builds a readable rejection message. With an empty body it stays as the reason
            ' and code, for example "Not Found (404)". With a JSON object body, the "error" value
            ' is appended if present, otherwise "message", giving for example "Not Found (404) -
            ' room closed".
            Select Case JsonResponse
              Case "" 'This is fine
              Case Else
                ' A body with no brace, or JSON without either key, is appended as it stands.
                If JsonResponse.IndexOf("{", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                  Dim Values As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(JsonResponse)
                  If Values.ContainsKey("error") Then
                    JsonResponse = Values("error")
                  ElseIf Values.ContainsKey("message") Then
                    JsonResponse = Values("message")
                  End If
                End If
                ' Any non-empty string compares greater than the empty string, so this only skips
                ' an empty value.
                If JsonResponse > "" Then
                  resultText &= " - " & JsonResponse
                End If
            End Select
          Catch ex As Exception

          End Try
          Debug($"Request to '{url}' failed ({ResponseMessage.StatusCode}) {ResponseMessage.ReasonPhrase}")
          Return New StringResult(String.Format(PlayoutStringResources.InviteToJoinTheRoomWasRejectedValueText, ResponseMessage.StatusCode, resultText))
        End If
        ' On success the response body is returned unchanged as the join parameters for the
        ' client.
        Dim Response = Await ResponseMessage.Content.ReadAsStringAsync
        Debug($"Received Response '{Response}'")
        Try
          Return New StringResult(Response)
        Catch ex As Exception
          Return Report(PlayoutStringResources.UnderstandingTheResponseToTheRequestToJoinTheRoomErrorText, ex)
        End Try
      Catch ex As HttpRequestException
        Return Report(PlayoutStringResources.CouldntPostInviteRequestToBRLiveText, ex)
      End Try

    Catch ex As Exception
      Return Report(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
    End Try

  End Function

  ''' <summary>
  ''' Passes the request through only when a playout manager client exists and is connected.
  ''' Otherwise it returns a failed result with a message explaining which precondition was not met.
  ''' </summary>
  Public Async Function SplitPlayerStopEvents() As Task(Of BooleanResult) Implements GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.SplitPlayerStopEvents
    Try
      Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ' Unlike the join method, this marks the message as received before checking the playout
      ' client.
      RemoteConnection.UpdateMessageReceivedDate()
      If RemoteConnection.PlayoutRemoteManagerClient Is Nothing Then
        Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText}
      End If

      Dim PlayoutManagerClient = RemoteConnection.PlayoutRemoteManagerClient
      If Not PlayoutManagerClient.IsConnected Then
        Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText}
      End If

      ' The location's own BooleanResult is returned unchanged.
      Return Await PlayoutManagerClient.HubProxy.Invoke(Of BooleanResult)("SplitPlayerStopEvents")
    Catch ex As Exception
      ' Every exception, including a failed lookup or invoke, becomes a failed result that carries
      ' both the exception and the reported message.
      Dim FailMessage As String = ___BRDebug.ReportError(RESStringResources.CouldntFindConnectionErrorText, ex, True)
      Return New BooleanResult(ex) With {.FailMessage = FailMessage}
    End Try
  End Function

End Class
#End If
