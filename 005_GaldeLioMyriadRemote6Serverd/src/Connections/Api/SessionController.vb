' Web API endpoints that check remote session ids and let privileged callers list or force-close
' sessions. VerifySessionId looks up the connection through RemoteConnectionManager, records
' activity on it and returns the user's reference, name, email and permissions. GetSessions and
' DisconnectSession share one gate for a caller with a ClaimsIdentity: the validated user must be
' a system account or have CanEditDatabaseSettings. A caller who fails that gate gets Nothing or
' False, not an HTTP error. DisconnectSession logs the forced disconnect to the engine's shared
' log and then removes the connection through RemoteEditEngine.
Imports System.Net
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.Connections
Imports System.Security.Claims

Namespace Connections.Api
    Public Class SessionController
        Inherits ApiController

        ''' <summary>
        ''' Reply to a session check. When the connection has no Myriad user, Reference is 0 and the
        ''' email and both permission sets are Nothing, but UserName still comes from the
        ''' connection.
        ''' </summary>
        Public Class VerifySessionIdResult
            Inherits BooleanResult

            Public Property Reference As Integer
            Public Property UserName As String
            Public Property EmailAddress As String
            Public Property MyriadPermissions As MyriadPermissions
            Public Property DirectoryPermissions As Directory6.DirectoryPermissions

        End Class

        <HttpGet>
        Public Function VerifySessionId(<FromUri> sessionId As String) As VerifySessionIdResult
            Try
                Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(sessionId)

                If remoteConnection Is Nothing Then
                    Throw New HttpResponseException(HttpStatusCode.Unauthorized)
                Else
                    ' Each successful check refreshes the connection's message-received date, so a
                    ' verify call counts as activity on that session.
                    remoteConnection.UpdateMessageReceivedDate()

                    Return New VerifySessionIdResult With {.Result = True,
                                                        .Reference = If(remoteConnection.MyriadUser Is Nothing, 0, remoteConnection.MyriadUser.Reference),
                                                        .UserName = remoteConnection.Username,
                                                        .EmailAddress = remoteConnection.MyriadUser?.Email1,
                                                        .MyriadPermissions = remoteConnection.MyriadUser?.MyriadPermissions,
                                                        .DirectoryPermissions = remoteConnection.MyriadUser?.DirectoryPermissions
                                                      }
                End If
            Catch ex As Exception
                ' This catch also wraps the Unauthorized thrown for an unknown id, so every
                ' failure reaches the client as 401, including unexpected exceptions, never as
                ' 500.
                Throw New HttpResponseException(HttpStatusCode.Unauthorized)
            End Try

        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        Public Function GetSessions() As List(Of SessionInformation)

            Dim identity = TryCast(User.Identity, ClaimsIdentity)

            If identity IsNot Nothing Then
                ' The claims identity is resolved to a validated user. A missing user at any step
                ' of the null-conditional chain ends as Nothing and is refused below.
                Dim validatedUser = AuthorizedOpenApiConnections.GetValidatedUserInfo(identity)

                Dim myriadUser = validatedUser?.User?.GetAsMyriadUser()

                If myriadUser Is Nothing Then
                    Return Nothing
                End If

                ' The caller needs either a system account or the CanEditDatabaseSettings general
                ' permission. Anyone else gets an empty result rather than a 403.
                If Not (myriadUser.IsSystemAccount OrElse myriadUser.MyriadPermissions.General.CanEditDatabaseSettings) Then
                    Return Nothing
                End If
            End If

            Return RemoteEditEngine.Current.GetAllSessionInformation(True)
        End Function


        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
        Public Async Function DisconnectSession(sessionId As String) As Task(Of Boolean)

            Dim identity = TryCast(User.Identity, ClaimsIdentity)

            If identity IsNot Nothing Then
                Dim validatedUser = AuthorizedOpenApiConnections.GetValidatedUserInfo(identity)

                Dim myriadUser = validatedUser?.User?.GetAsMyriadUser()

                If myriadUser Is Nothing Then
                    Return False
                End If

                ' Same permission gate as GetSessions. Here a refusal returns False instead of
                ' Nothing.
                If Not (myriadUser.IsSystemAccount OrElse myriadUser.MyriadPermissions.General.CanEditDatabaseSettings) Then
                    Return False
                End If
            End If

            Try
                Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(sessionId)

                If remoteConnection Is Nothing Then
                    Throw New HttpResponseException(HttpStatusCode.NotFound)
                Else
                    ' The forced disconnect is written to the shared log, with the session's user
                    ' name, before the removal is awaited.
                    RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Http, String.Format(My.Resources.RESStringResources.ForceDisconnectingUserSessionViaRESTAPIText, remoteConnection.Username))
                    Return Await RemoteEditEngine.Current.RemoveConnectionAsync(remoteConnection)
                End If
            Catch ex As HttpResponseException
                ' Rethrown as-is, so the 404 for an unknown session is not turned into a 500 by
                ' the general catch below.
                Throw
            Catch ex As Exception
                Throw New HttpResponseException(HttpStatusCode.InternalServerError)
            End Try

        End Function


    End Class

End Namespace
