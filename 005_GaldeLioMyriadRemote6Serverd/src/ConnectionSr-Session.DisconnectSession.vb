Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

    ''' <summary>
    ''' Force-disconnects another session. The caller must pass four gates in order: a selected
    ''' station, remote administration enabled, logged in, and the CanEditApplicationSettings
    ''' permission. Only then is the target looked up by sessionId and removed through
    ''' RemoteEditEngine.
    ''' </summary>
    Public Async Function DisconnectSession(sessionId As String) As Task(Of BooleanResult) Implements ISessionSr.DisconnectSession
        Using EnterExitDebugging()

            Try
                ' This is the caller's own connection, used only for the gates. The session being
                ' disconnected is looked up separately, from the sessionId argument.
                Dim RemoteConnection As RemoteConnection = MyriadRemote6.Serverd.RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
                RemoteConnection.UpdateMessageReceivedDate()

                'Check license

                If RemoteConnection.StationId < 0 Then
                    ' A negative StationId means no station has been selected. Zero and above pass
                    ' this gate.
                    Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
                    Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
                End If

                If RemoteConnection.CanRemoteAdminister = False Then
                    Append("Does not have CanRemoteAdminister feature")
                    Return New BooleanResult(False, MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteAdministrationText)
                End If

                'Check user is logged in

                If RemoteConnection.DirectoryDatabase Is Nothing OrElse RemoteConnection.MyriadUser?.MyriadPermissions Is Nothing Then
                    ' This branch is also taken when MyriadUser is Nothing, because the ?.
                    ' operator then yields Nothing for MyriadPermissions.
                    Append("Not logged in")
                    Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                End If

                'Check permissions

                If Not RemoteConnection.MyriadUser.MyriadPermissions.General.CanEditApplicationSettings Then
                    ' The permission message refers to seeing active connections, but the same
                    ' permission also gates disconnecting one.
                    Append("Doesn't have CanEditApplicationSettings permissions")
                    Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHavePermissionsToSeeActiveConnectionsNeedCanEditApplicationSettingsPermissionsText)
                End If

                ' The inner Try keeps target-lookup and removal failures apart, so the reported
                ' message can name the sessionId.
                Try
                    Dim Connection As RemoteConnection = MyriadRemote6.Serverd.RemoteConnectionManager.GetFromSessionId(sessionId)

                    ' Whether the lookup throws or returns Nothing, reading Username fails and
                    ' ends in the inner Catch. The log entry is written before removal, so it
                    ' exists even if removal fails.
                    RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Remote, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ForceDisconnectingSessionViaRemoteText, Connection.Username))

                    ' A False from RemoveConnectionAsync is passed straight through as the result.
                    Dim Result As Boolean = Await RemoteEditEngine.Current.RemoveConnectionAsync(Connection)

                    Return New BooleanResult(Result)
                Catch ex As Exception
                    ' ReportError returns the text that becomes FailMessage.
                    Dim FailMessage = ReportError(Nothing, $"couldn't find the connection with the session id {sessionId}", ex, True)

                    Return New BooleanResult(ex) With {.FailMessage = FailMessage}
                End Try

            Catch ex As Exception
                ' This outer Catch covers failures while finding the caller's connection and
                ' running the gate checks.
                Dim FailMessage = ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)

                Return New BooleanResult(ex) With {.FailMessage = FailMessage}
            End Try

        End Using

    End Function

End Class
