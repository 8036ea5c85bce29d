' Two SignalR hub methods let a remote client list and issue directory user security tokens. Each
' looks up the caller's RemoteConnection by SignalR connection id and refreshes its last-message
' time. It then runs the same gates in order: a station is selected, the station allows remote
' directory management, the user is logged in with directory permissions, and the user has
' CanEditUsersAnywhere. Users without CanEditUsers may act only on their own contact. Failures
' come back as an ObjectResult carrying a FailMessage or the exception, never thrown to the
' client.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements News.INewsSr
    Implements MyriadNewsDatabaseCore6.INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements IStationSr
    Implements MyriadTasks.ITasksSr
    Implements IConnectionSr
    Implements IDirectorySr
    Implements IImporterGroupsSr
    Implements ILogSr
    Implements IMediaSr
    Implements IScheduleSr
    Implements ISecuritySr

#Region "Directory access"

#Region "User Security Tokens"

    ''' <summary>
    ''' Loads the contact by reference first. Its GUID keys the token query, and its Reference is
    ''' compared with the caller's for the own-contact rule.
    ''' </summary>
    Public Async Function ReadUserSecurityTokens(contactReference As Integer) As Task(Of ObjectResult(Of List(Of UserSecurityToken))) Implements IDirectorySr.ReadUserSecurityTokens
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            ' A negative StationId means no station is selected. This is checked before any
            ' permission check.
            If connection.StationId < 0 Then
                DebugAppend(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of List(Of UserSecurityToken)) With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText}
            End If

            If Not connection.CanRemoteManageDirectory Then
                DebugAppend("Does not have Manage Directory feature")
                Return New ObjectResult(Of List(Of UserSecurityToken)) With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText}
            End If

            ' If MyriadUser is Nothing, the ?. yields Nothing and this returns the not-logged-in
            ' message. If MyriadUser is some other type, DirectCast throws and the outer Catch
            ' reports it.
            If connection.DirectoryDatabase Is Nothing OrElse DirectCast(connection.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                DebugAppend("Not logged in")
                Return New ObjectResult(Of List(Of UserSecurityToken)) With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
            End If

            ' CanEditUsersAnywhere is the minimum permission for any remote token access, even on
            ' the caller's own tokens.
            If Not DirectCast(connection.MyriadUser, Directory6.Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                DebugAppend("Doesn't have CanEditUsersAnywhere permissions")
                Return New ObjectResult(Of List(Of UserSecurityToken)) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText}
            End If

            ' Exceptions from the database calls are returned inside the result without going
            ' through ReportError.
            Try
                Dim foundContact As Directory6.Contact = Await connection.DirectoryDatabase.ReadContactAsync(contactReference, True)

                ' Without CanEditUsers, the request passes only when the found contact's Reference
                ' equals the caller's. And evaluates both operands, so foundContact.Reference is
                ' always read.
                If Not DirectCast(connection.MyriadUser, Directory6.Contact).DirectoryPermissions.CanEditUsers And foundContact.Reference <> DirectCast(connection.MyriadUser, Directory6.Contact).Reference Then
                    DebugAppend("Cannot edit other users tokens")
                    Return New ObjectResult(Of List(Of UserSecurityToken)) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditOtherUsersSecurityTokensText}
                End If

                Dim result As ObjectResult(Of List(Of UserSecurityToken)) = Await connection.DirectoryDatabase.ReadUserSecurityTokensAsync(foundContact.GUID)

                ' Result can be Nothing when the read failed, in which case the result is returned
                ' unchanged.
                If result?.Result IsNot Nothing Then
                    For Each t As UserSecurityToken In result.Result
                        If t.Token IsNot Nothing Then
                            ' The list items are changed in place before returning. Each token
                            ' keeps its first four characters followed by ten dashes, so
                            ' "abcdefgh" becomes "abcd----------". Substring(0, 4) needs a token
                            ' of at least four characters.
                            t.Token = t.Token.Substring(0, 4) & "----------" ' Token is one way encrypted. And this value isn't expected to be correct
                        End If
                    Next
                End If

                Return result
            Catch ex As Exception
                Return New ObjectResult(Of List(Of UserSecurityToken))(False, ex)
            End Try
        Catch ex As Exception
            ' Reached when the connection lookup or an earlier step throws. Here the error is
            ' reported as well as returned.
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)

            Return New ObjectResult(Of List(Of UserSecurityToken))(False, ex)
        End Try
    End Function

    ''' <summary>
    ''' Issues a token for the user named by params.UserGuid. The same gates apply, and the database
    ''' layer builds the token.
    ''' </summary>
    Public Async Function IssueUserSecurityToken(params As IssueUserSecurityTokenParams) As Task(Of ObjectResult(Of UserSecurityToken)) Implements IDirectorySr.IssueUserSecurityToken
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            connection.UpdateMessageReceivedDate()

            If connection.StationId < 0 Then
                DebugAppend(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of UserSecurityToken) With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText}
            End If

            If Not connection.CanRemoteManageDirectory Then
                DebugAppend("Does not have Manage Directory feature")
                Return New ObjectResult(Of UserSecurityToken) With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText}
            End If

            If connection.DirectoryDatabase Is Nothing OrElse DirectCast(connection.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing Then
                DebugAppend("Not logged in")
                Return New ObjectResult(Of UserSecurityToken) With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
            End If

            If Not DirectCast(connection.MyriadUser, Directory6.Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                DebugAppend("Doesn't have CanEditUsersAnywhere permissions")
                Return New ObjectResult(Of UserSecurityToken) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText}
            End If

            ' Overwrites any client-supplied IssuedByLoginName with the session user's login name.
            ' This is set before the own-user check runs.
            params.IssuedByLoginName = DirectCast(connection.MyriadUser, Directory6.Contact).LoginName

            Try
                ' This own-user check compares GUIDs rather than references, because params
                ' identify the target only by UserGuid.
                If Not DirectCast(connection.MyriadUser, Directory6.Contact).DirectoryPermissions.CanEditUsers And params.UserGuid <> DirectCast(connection.MyriadUser, Directory6.Contact).GUID Then
                    DebugAppend("Cannot edit other users tokens")
                    Return New ObjectResult(Of UserSecurityToken) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditOtherUsersSecurityTokensText}
                End If

                ' The issued token is passed back as the database returned it, with none of the
                ' masking that ReadUserSecurityTokens applies.
                Dim result As ObjectResult(Of UserSecurityToken) = Await connection.DirectoryDatabase.IssueUserSecurityTokenAsync(params)

                Return result
            Catch ex As Exception
                Return New ObjectResult(Of UserSecurityToken)(False, ex)
            End Try
        Catch ex As Exception
            ' Same outer handling as the read method: report the error, then return the exception
            ' in a failed result.
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)

            Return New ObjectResult(Of UserSecurityToken)(False, ex)
        End Try
    End Function

#End Region

#End Region

End Class
