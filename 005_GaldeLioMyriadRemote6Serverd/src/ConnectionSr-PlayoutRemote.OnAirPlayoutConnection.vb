' Hub methods that attach a remote client's session to the station's on-air playout location and
' detach it again. ConnectToOnAirPlayout finds the session's RemoteConnection by its SignalR
' connection id. It runs permission, database, station, schedule and enabler checks, returning a
' specific result code at the first failure. It then resolves the on-air controller's location and
' network address, replaces any existing PlayoutManagerClient and connects a new one.
' DisconnectFromPlayout tears down that client and clears the address, location info and location
' id fields that the connect path fills in.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of Core.ICallbackSr)

#Region "ConnectToOnAirPlayout"

    Public Async Function ConnectToOnAirPlayout() As Task(Of ObjectResult(Of ConnectResultEnum))
        Try
            ' If the lookup yields Nothing, the next call throws and the catch block reports
            ' CouldntFindConnection.
            Dim RemoteConn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            RemoteConn.UpdateMessageReceivedDate()
            Dim connection As RemoteConnection = RemoteConn
            With connection
                ' Check that we have user permissions
                If (.MyriadUser?.MyriadPermissions?.General Is Nothing) Then _
                    Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.MissingSecurityInfo, Core.My.Resources.RESStringResources.NoSecurityInfoText)
                ' The null check above guarantees General exists here; system accounts bypass the
                ' CanUsePlayoutRemote flag.
                If (Not .MyriadUser.MyriadPermissions.General.CanUsePlayoutRemote AndAlso Not .MyriadUser.IsSystemAccount) Then _
                    Return New ObjectResult(Of ConnectResultEnum)(Common6.ResultMessageEnum.PermissionDenied, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNoPermissionsToRemotelyConnectToMyriadPlayoutText)
                If .MyriadDatabase Is Nothing Then _
                    Return New ObjectResult(Of ConnectResultEnum)(Responses.ConnectResultEnum.NoOpenDatabase, Core.My.Resources.RESStringResources.NoOpenStationDatabaseText)
                ' A negative StationId means the session has not opened a station.
                If .StationId < 0 Then _
                    Return New ObjectResult(Of ConnectResultEnum)(Responses.ConnectResultEnum.NoStationOpened, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoStationOpenedText)
                ' Requires that the user may edit the station's current scheduled log hour before
                ' any playout link is made.
                If Not CanEditCurrentScheduledLogHour(.StationId, True, True).Result Then _
                    Return New ObjectResult(Of ConnectResultEnum)(Common6.ResultMessageEnum.PermissionDenied, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToConnectToTheStudioForCurrentHourText)

                ' Check station enabler permissions
                Dim enablerInfo As StationEnablerCodeInfo = Await .MyriadDatabase.ReadStationEnablerCodeAsync(.StationId, True, False, True)

                ' A missing enabler is reported with the same ExpiredEnablerCode value as an
                ' expired one, distinguished only by its message text.
                If enablerInfo Is Nothing Then _
                    Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.ExpiredEnablerCode, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveAnEnablerCodeText)
                If enablerInfo.HasExpired Then _
                    Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.ExpiredEnablerCode, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationEnablerHasExpiredText)
                ' Anywhere clients, over SignalR or the website, need AnywherePro or AnywherePlus;
                ' every other client type needs PlayoutRemotePro.
                If .ClientApplicationType = ClientApplicationTypeEnum.AnywhereSignalR OrElse .ClientApplicationType = ClientApplicationTypeEnum.AnywhereWebsite Then
                    ' Check for Myriad Anywhere enabler
                    If enablerInfo.AnywherePro OrElse enablerInfo.AnywherePlus Then
                        ' Correct enabler codes for Anywhere
                    Else
                        Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.ExpiredEnablerCode, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationEnablerCodeNotAllowConnectionsFromMyriadAnywhereProText)
                    End If
                Else
                    ' Check for Myriad Playout Remote enabler
                    If Not enablerInfo.PlayoutRemotePro Then Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.ExpiredEnablerCode, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationEnablerCodeNotAllowConnectionsFromMyriadPlayoutRemoteText)
                End If
            End With


            ' Find the on air controller on the station
            Dim onAirController As OnAirControllerInformation = connection.MyriadDatabase.ReadOnAirController(RemoteConn.StationId, True)
            ___BRDebug.Append2(___BRDebug.DebugMode, String.Format("Result: {0}", If(onAirController Is Nothing, "No on-air controller", onAirController.ToString)))
            ' A location id of 0 is treated the same as having no controller; 0 is also the value
            ' DisconnectFromPlayout uses to mean no location.
            If onAirController Is Nothing OrElse onAirController.OnAirControllerLocationId = 0 Then
                Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.NoOnAirController, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SelectedStationDoesNotCurrentlyHaveAnOnAirControllerText)
            End If

            ' Get the location info for the on air controller
            Dim locationInfo As LocationInfo = Await connection.MyriadDatabase.ReadLocationInfoAsync(onAirController.OnAirControllerLocationId, True)
            ' All checks so far return before the existing playout client is touched, so a failure
            ' here leaves any previous connection in place.
            If locationInfo Is Nothing Then Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.MissingSecurityInfo, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SelectedPlayoutLocationCouldNotBeResolvedText)

            ' Get the playout address
            Dim address As String = locationInfo.GetSuggestedNetworkConnectionAddress()
            ' A blank address also stops before the old client is disconnected.
            If String.IsNullOrWhiteSpace(address) Then Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.MissingNetworkConnectionAddress, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NetworkAddressForPlayoutLocationCouldNotBeDeterminedText)

            ' Disconnect from the previous remote manager
            If connection.PlayoutRemoteManagerClient IsNot Nothing Then
                ' The old client is disconnected and its fields are cleared so that a session
                ' holds at most one playout client at a time.
                Await connection.PlayoutRemoteManagerClient.DisconnectAsync
                connection.PlayoutRemoteManagerClient = Nothing
                connection.PlayoutRemoteLocationInfo = Nothing
                connection.PlayoutRemoteAddress = Nothing
                connection.PlayoutRemoteLocationId = 0
            End If

            ' Favourites are initialised after the old client is gone and before the new target
            ' fields are set.
            Await connection.InitialiseFavouritesAsync()

            ' These fields are assigned before ConnectAsync runs, so if the connect fails they
            ' still describe the new target rather than being cleared.
            connection.PlayoutRemoteAddress = address
            connection.PlayoutRemoteLocationId = onAirController.OnAirControllerLocationId
            connection.PlayoutRemoteLocationInfo = locationInfo

            ' Connect to the remote manager
            connection.PlayoutRemoteManagerClient = New PlayoutManagerClient(connection.ClientApplicationType, locationInfo.SoftwareType) With {
                .AuthenticationUsername = RemoteConn.MyriadUser?.LoginName,
                .AuthenticationPassword = RemoteConn.MyriadUser.PasswordMd5
            }
            ' The client authenticates with the user's login name and PasswordMd5 value; its
            ' connect result is passed through to the caller unchanged.
            Dim result As EnumResult(Of ConnectResultEnum) = Await connection.PlayoutRemoteManagerClient.ConnectAsync(address, RemoteConn.StationId, True)
            Return New ObjectResult(Of ConnectResultEnum)(result)

        Catch ex As Exception
            ' Error
            ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' Any exception, whether from validation, database reads or the connect itself, is
            ' mapped to CouldntFindConnection and carries the exception.
            Return New ObjectResult(Of ConnectResultEnum)(ConnectResultEnum.CouldntFindConnection, ex)
        End Try
    End Function

#End Region

#Region "DisconnectFromPlayout"

    Public Async Function DisconnectFromPlayout() As Task(Of BooleanResult)
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' Only an existing client is disconnected, but the address and location fields below
            ' are cleared either way.
            If connection.PlayoutRemoteManagerClient IsNot Nothing Then
                Await connection.PlayoutRemoteManagerClient.DisconnectAsync
                connection.PlayoutRemoteManagerClient = Nothing
            End If
            connection.PlayoutRemoteAddress = Nothing
            connection.PlayoutRemoteLocationInfo = Nothing
            connection.PlayoutRemoteLocationId = 0

            ' Returns True whenever no exception occurred, including when no client was connected.
            Return New BooleanResult(True)

        Catch ex As Exception
            ' Error
            ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' Failures are logged and returned as a False result instead of propagating to the
            ' SignalR caller.
            Return New BooleanResult(False, ex)
        End Try
    End Function

#End Region

End Class
