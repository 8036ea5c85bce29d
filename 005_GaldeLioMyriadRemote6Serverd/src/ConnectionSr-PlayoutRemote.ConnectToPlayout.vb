' Connects the caller's remote session to the playout instance at a chosen location through a
' SignalR hub call. The session is found by the hub connection id. It then passes a fixed series
' of gates: user permissions, open database and station, rights over the current scheduled log
' hour, the station enabler code, and the location's network address. Each failed gate returns its
' own ConnectResultEnum with a message. Only when every gate passes is any previous playout client
' dropped, favourites initialised, the new location stored and a fresh PlayoutManagerClient
' connected. Any exception is reported and returned as an internal error.
Imports Microsoft.AspNet.SignalR
Imports Swashbuckle.Swagger.Annotations

Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.Controllers


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Methods - IConnection API"

    ''' <summary>
    ''' Connects to the playout instance running at the specified location.
    ''' </summary>
    Public Async Function ConnectToPlayout(locationId As Integer) As Task(Of ObjectResult(Of ConnectResultEnum))

      Try
        ' If no session is found, the exception raised here or on the next line ends in the catch
        ' block as InternalError.
        Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
        remoteConnection.UpdateMessageReceivedDate()

        With remoteConnection
          If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
            Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.NoSecurityInfo, RESStringResources.NoSecurityInfoText)
          End If
          ' System accounts may connect even without the CanUsePlayoutRemote permission.
          If Not .MyriadUser.MyriadPermissions.General.CanUsePlayoutRemote AndAlso Not .MyriadUser.IsSystemAccount Then
            Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.UserDoesNotHavePermissionToConnectToPlayoutRemote, PlayoutStringResources.UserNoPermissionsToRemotelyConnectToMyriadPlayoutText)
          End If

          If .MyriadDatabase Is Nothing Then
            Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.NoDatabaseOpened, RESStringResources.NoOpenStationDatabaseText)
          End If
          ' A negative StationId marks a session with no station open.
          If .StationId < 0 Then
            Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.StationNotOpened, PlayoutStringResources.NoStationOpenedText)
          End If

          ' The check runs against the session's own station, not the requested location.
          Dim editCurrentScheduledLogHourAllowed = CanEditCurrentScheduledLogHour(.StationId, True, True)
          If Not editCurrentScheduledLogHourAllowed.Result Then
            'We can only connect if we have permission to edit (or make changes to) the current scheduled log hour
            Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.UserDoesNotHavePermissionToConnectToPlayoutRemote, PlayoutStringResources.NoPermissionsToConnectToTheStudioForCurrentHourText)
          End If

          Dim enablerCode = Await .MyriadDatabase.ReadStationEnablerCodeAsync(.StationId, True, False, True)
          If enablerCode Is Nothing Then
            Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.CannotConnectDueToStationEnablerCodeIssue, PlayoutStringResources.StationDoesNotHaveAnEnablerCodeText)
          End If
          If enablerCode.HasExpired Then
            Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.CannotConnectDueToStationEnablerCodeIssue, PlayoutStringResources.StationEnablerHasExpiredText)
          End If

          ' Orca client types need either the AnywherePro or the AnywherePlus enabler, and all
          ' other client types need PlayoutRemotePro. For example, an OrcaStudioPro client on a
          ' station enabled only for PlayoutRemotePro is refused.
          Select Case .ClientApplicationType
            Case ClientApplicationTypeEnum.OrcaStudioPro, ClientApplicationTypeEnum.OrcaStudioAnywherePlusPro
              If Not enablerCode.AnywherePro AndAlso Not enablerCode.AnywherePlus Then
                'MRAP only works when the station has enablers for it
                Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.CannotConnectDueToStationEnablerCodeIssue, PlayoutStringResources.StationEnablerCodeNotAllowConnectionsFromMyriadAnywhereProText)
              End If
            Case Else
              If Not enablerCode.PlayoutRemotePro Then
                Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.CannotConnectDueToStationEnablerCodeIssue, PlayoutStringResources.StationEnablerCodeNotAllowConnectionsFromMyriadPlayoutRemoteText)
              End If
          End Select

          Dim locationInfo = Await .MyriadDatabase.ReadLocationInfoAsync(locationId, True)
          If locationInfo Is Nothing Then
            Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.NoLocationSelected, PlayoutStringResources.SelectedLocationCouldNotBeFoundText)
          End If

          Dim networkAddress = locationInfo.GetSuggestedNetworkConnectionAddress

          ' A null, empty or whitespace address fails here, before any session state has been
          ' changed.
          If String.IsNullOrWhiteSpace(networkAddress) Then
            Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.CannotConnectDueToLocationIssue, PlayoutStringResources.NetworkAddressForSelectedLocationCouldNotBeDeterminedText)
          End If
          ' The address is stored before the old client is torn down, so it is kept even if a
          ' later step throws.
          .PlayoutRemoteAddress = networkAddress

          ' The existing client is disconnected and its location fields cleared, so the session
          ' never keeps a client pointing at the old location.
          If .PlayoutRemoteManagerClient IsNot Nothing Then
            Await .PlayoutRemoteManagerClient.DisconnectAsync
            .PlayoutRemoteManagerClient = Nothing
            .PlayoutRemoteLocationId = 0
            .PlayoutRemoteLocationInfo = Nothing
          End If

          'Favourites are Windows file shares, so we need to be under the impersonation account to see them
          Await .InitialiseFavouritesAsync

          ' The location and the new client are assigned only after favourites initialise, so an
          ' exception there leaves the session with no client.
          .PlayoutRemoteLocationInfo = locationInfo
          .PlayoutRemoteLocationId = locationId
          ' The credentials come from the session user, which the check at the top of the method
          ' guarantees is present.
          .PlayoutRemoteManagerClient = New PlayoutManagerClient(.ClientApplicationType, locationInfo.SoftwareType) With {
            .AuthenticationUsername = remoteConnection.MyriadUser?.LoginName,
            .AuthenticationPassword = remoteConnection.MyriadUser.PasswordMd5
          }

          ' The client's connect result is passed back unchanged, so whether the connection
          ' succeeded is decided entirely by PlayoutManagerClient.
          Dim result = Await .PlayoutRemoteManagerClient.ConnectAsync(networkAddress, remoteConnection.StationId, True)
          Return New ObjectResult(Of ConnectResultEnum)(result)

        End With

      Catch ex As Exception
        ' The error is reported first, and the exception is then carried back to the caller inside
        ' the InternalError result.
        ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
        Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.InternalError, ex)
      End Try
    End Function


#End Region

  End Class
