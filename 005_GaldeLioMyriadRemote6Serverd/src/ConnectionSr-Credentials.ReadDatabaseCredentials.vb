' Returns the stored database credentials of a given type to the remote client that calls this hub
' method, but only after several gate checks. The caller's remote connection is looked up from the
' SignalR connection id and its last-message time is refreshed. The request is then refused, with
' a fail message, if remote administration is off, no user is logged in, or the user cannot edit
' database settings. Otherwise the request goes to the connection's database credential storage,
' and any exception comes back wrapped in the result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Credentials
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr

    Public Async Function ReadDatabaseCredentials(credentialType As CredentialTypeEnum, includeSecrets As Boolean) As Threading.Tasks.Task(Of ObjectResult(Of List(Of CredentialInfo))) Implements ICredentialsSr.ReadDatabaseCredentials
        Try
            Dim remote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With remote
                .UpdateMessageReceivedDate()

                ' Only this rejection is written to the connection log; the permission rejections
                ' below just return a fail message.
                If .CanRemoteAdminister = False Then
                    remote.AddToLog(My.Resources.RESStringResources.RejectedReadingCredentialsRemoteAdministrationNotEnabledText, MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.RemoteClient, RemoteLogging.LoggingLevelEnum.Error)
                    Return New ObjectResult(Of List(Of CredentialInfo)) With {.FailMessage = My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText}
                End If

                ' The null-conditional chain treats a missing user, a missing permissions object
                ' or missing general permissions alike, as not logged in.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Return New ObjectResult(Of List(Of CredentialInfo)) With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}

                ElseIf .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then ' I think just add protection to ensure only people who can access configuration can access settings
                    Debug.Append("Doesn't have CanEditDatabaseSettings permissions")

                    Return New ObjectResult(Of List(Of CredentialInfo)) With {.FailMessage = My.Resources.DatabaseResources.UserNotAuthorisedToReadCredentialsErrorText}

                Else
                    ' Both the type filter and the includeSecrets flag go straight to storage, and
                    ' its result is returned unchanged.
                    Dim result = Await .MyriadDatabase.CredentialsStorage.ReadDatabaseCredentialsAsync(credentialType, includeSecrets)
                    ' If the result or its list is Nothing, the count is logged as 0.
                    Debug.Append($"Result count {If(result?.Result?.Count, 0)}")
                    Return result
                End If
            End With

        Catch ex As Exception
            ' If the session lookup gives Nothing, the member access above throws and ends up
            ' here.
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of CredentialInfo))(ex)
        End Try
    End Function

End Class
