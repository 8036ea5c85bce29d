' Lets a remote client delete or revoke a user security token and list the registered application
' areas from the directory database. Each call finds the caller's RemoteConnection by its SignalR
' connection id and refreshes its last-message time. It then runs guard checks in a fixed order: a
' station is selected, remote directory management is enabled, the caller is logged in with
' directory permissions and, for the token methods only, holds CanEditUsersAnywhere. A failed
' guard returns a result carrying a fail message rather than throwing. Database work sits in an
' inner Try that returns its exceptions in the result, while the outer Catch also reports the
' error.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    ''' <summary>
    ''' Succeeds only if the caller passes every guard and, without CanEditUsers, owns the token;
    ''' the outcome is whatever the directory database's delete returns.
    ''' </summary>
    Public Async Function DeleteUserSecurityToken(params As DeleteTokenParams) As Task(Of BooleanResult) Implements IConnectionSr.DeleteUserSecurityToken
        Const MethodName As String = "DeleteUserSecurityToken"
        EnterMethod2(DebugMode.Function, "", MethodName)
        Try
            ' Everything after this lookup relies on the connection's state, so any exception here
            ' or in the guards lands in the outer Catch, which reports it under the
            ' couldn't-find-connection text.
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' A negative StationId means no station is selected; zero and above pass.
            If conn.StationId < 0 Then
                Append(DatabaseResources.NoStationSelectedText)
                Return New BooleanResult() With {.FailMessage = DatabaseResources.NoStationSelectedText}
            End If
            If conn.CanRemoteManageDirectory = False Then
                Append("Does not have Manage Directory feature")
                Return New BooleanResult() With {.FailMessage = RESStringResources.StationNotEnabledForRemoteDirectoryManagementText}
            End If
            ' The ?. makes a missing MyriadUser count as not logged in rather than throwing here;
            ' a MyriadUser that is not a Contact makes CType throw, which the outer Catch handles.
            If conn.DirectoryDatabase Is Nothing OrElse CType(conn.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                Append("Not logged in")
                Return New BooleanResult() With {.FailMessage = GeneralResources.NotLoggedInText}
            End If
            If Not CType(conn.MyriadUser, Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                Append("Doesn't have CanEditUsersAnywhere permissions")
                Return New BooleanResult() With {.FailMessage = PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText}
            End If


            ' Overwrites any value the client sent, so the database records the login name of the
            ' authenticated caller.
            params.DeletedByLoginName = CType(conn.MyriadUser, Contact).LoginName

            Try
                ' The token is always read, even for callers with CanEditUsers who do not need the
                ' ownership check.
                Dim Token As ObjectResult(Of UserSecurityToken) = Await conn.DirectoryDatabase.ReadUserSecurityTokenAsync(params.Token)
                ' AndAlso skips Token.Result when CanEditUsers is set.
                ' If Result is Nothing for a caller without CanEditUsers, the inner Catch returns the exception. For example, a
                ' caller without CanEditUsers may delete a token only when its UserGuid equals
                ' their own GUID.
                If Not CType(conn.MyriadUser, Contact).DirectoryPermissions.CanEditUsers AndAlso Token.Result.UserGuid <> CType(conn.MyriadUser, Contact).GUID Then
                    Append("Cannot edit other users tokens")
                    Return New BooleanResult() With {.FailMessage = PlayoutStringResources.NoPermissionsToEditOtherUsersSecurityTokensText}
                End If

                ' The database's BooleanResult is passed back unchanged, including its own fail
                ' message.
                Return Await conn.DirectoryDatabase.DeleteUserSecurityTokenAsync(params)
            Catch ex As Exception
                ' Failures during the read or the delete come back to the client with the
                ' exception and are not passed to ReportError.
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception
            ' The colon joins two statements on one line: the error is reported first, then the
            ' failure result is returned.
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex) : Return New BooleanResult(False, ex)
        Finally
            ' Runs on every return and exception path, so each EnterMethod2 call is always matched
            ' by an ExitMethod2.
            ExitMethod2(DebugMode.Function, "", MethodName)
        End Try
    End Function


    ''' <summary>
    ''' Follows the same guard order and ownership rule as DeleteUserSecurityToken, but calls the
    ''' revoke operation.
    ''' </summary>
    Public Async Function RevokeUserSecurityToken(params As RevokeTokenParams) As Task(Of BooleanResult) Implements IConnectionSr.RevokeUserSecurityToken
        Const MethodName As String = "RevokeUserSecurityToken"
        EnterMethod2(DebugMode.Function, "", MethodName)
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            If conn.StationId < 0 Then
                Append(DatabaseResources.NoStationSelectedText)
                Return New BooleanResult() With {.FailMessage = DatabaseResources.NoStationSelectedText}
            End If
            If conn.CanRemoteManageDirectory = False Then
                Append("Does not have Manage Directory feature")
                Return New BooleanResult() With {.FailMessage = RESStringResources.StationNotEnabledForRemoteDirectoryManagementText}
            End If
            If conn.DirectoryDatabase Is Nothing OrElse CType(conn.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                Append("Not logged in")
                Return New BooleanResult() With {.FailMessage = GeneralResources.NotLoggedInText}
            End If
            If Not CType(conn.MyriadUser, Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                Append("Doesn't have CanEditUsersAnywhere permissions")
                Return New BooleanResult() With {.FailMessage = PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText}
            End If


            ' Stamped before the database call so the revoke is attributed to the authenticated
            ' caller, not to a client-supplied name.
            params.RevokedByLoginName = CType(conn.MyriadUser, Contact).LoginName

            Try
                Dim Token As ObjectResult(Of UserSecurityToken) = Await conn.DirectoryDatabase.ReadUserSecurityTokenAsync(params.Token)
                ' AndAlso skips Token.Result when CanEditUsers is set.
                If Not CType(conn.MyriadUser, Contact).DirectoryPermissions.CanEditUsers AndAlso Token.Result.UserGuid <> CType(conn.MyriadUser, Contact).GUID Then
                    Append("Cannot edit other users tokens")
                    Return New BooleanResult() With {.FailMessage = PlayoutStringResources.NoPermissionsToEditOtherUsersSecurityTokensText}
                End If

                ' The result of the revoke is returned as is. An exception from the read or the
                ' revoke falls to the Catch below.
                Return Await conn.DirectoryDatabase.RevokeUserSecurityTokenAsync(params)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex) : Return New BooleanResult(False, ex)
        Finally
            ExitMethod2(DebugMode.Function, "", MethodName)
        End Try

    End Function


    ''' <summary>
    ''' Needs only a selected station, the directory feature and a login; unlike the token methods,
    ''' it does not require CanEditUsersAnywhere.
    ''' </summary>
    Public Async Function ReadRegisteredApplicationAreas() As Task(Of ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))) Implements IConnectionSr.ReadRegisteredApplicationAreas
        Const MethodName As String = "ReadRegisteredApplicationAreas"
        EnterMethod2(DebugMode.Function, "", MethodName)
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            If conn.StationId < 0 Then
                Append(DatabaseResources.NoStationSelectedText)
                ' A typed Nothing goes to the constructor that takes a value and a message, so the
                ' client gets a null list together with the fail text.
                Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(CType(Nothing, List(Of KeyValuePair(Of Integer, String))), DatabaseResources.NoStationSelectedText)
            End If
            If conn.CanRemoteManageDirectory = False Then
                Append("Does not have Manage Directory feature")
                Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(CType(Nothing, List(Of KeyValuePair(Of Integer, String))), RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
            End If
            If conn.DirectoryDatabase Is Nothing OrElse CType(conn.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                Append("Not logged in")
                Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(CType(Nothing, List(Of KeyValuePair(Of Integer, String))), GeneralResources.NotLoggedInText)
            End If

            Try
                ' The list comes straight from the directory database, with True passed through as
                ' is.
                Dim result As List(Of KeyValuePair(Of Integer, String)) = Await conn.DirectoryDatabase.ReadRegisteredApplicationAreasAsync(True)

                Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(result)
            Catch ex As Exception
                Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(ex)
            End Try
        Catch ex As Exception
            ' Unlike the inner Catch, this path also calls ReportError before returning the
            ' exception to the client.
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex) : Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(ex)
        Finally
            ExitMethod2(DebugMode.Function, "", MethodName)
        End Try
    End Function

End Class
