' Two SignalR hub methods on ConnectionSr serve remote directory requests: tombstoning a contact
' and reporting user-account counts. Each one finds the caller's remote connection from the
' SignalR connection id, refreshes its last-message date, and checks station selection and login
' before using the directory database. Errors come back as result objects with a message instead
' of escaping the hub. An inner catch covers the database work, and an outer catch reports
' anything else as a connection error. DebugExitMethod in each Finally block pairs with
' DebugEnterMethod on every return path.
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports DirectoryUserCounts = GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr.DirectoryUserCounts
Imports GaldeLio.MyriadRemote6.Core
Imports Directory = GaldeLio.Directory6

Partial Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "Directory Reading & Searching"
#Region "Users & Contacts"
#Region "Edit User"

    ''' <summary>
    ''' Tombstones a Contact
    ''' </summary>
    ''' <param name="contactReference">Reference of the contact to tombstone</param>
    ''' <returns>The result of the tombstone operation</returns>
    Public Async Function TombstoneContact(contactReference As Integer, params As Directory.DirectoryDatabase.TombstoneParams) As Task(Of BooleanResult) Implements IDirectorySr.TombstoneContact
        DebugEnterMethod()
        Try
            ' Zero and negative references are refused before the connection lookup, so no
            ' database work happens for them.
            If contactReference <= 0 Then
                Return New BooleanResult(False, PlayoutStringResources.ContactReferenceWasNotSuppliedText)
            End If

            ' If the lookup throws or yields Nothing, the first member access in the With block
            ' fails and the outer catch reports it as a connection error.
            Dim remoteConn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With remoteConn
                .UpdateMessageReceivedDate()
                ' The checks run in a fixed order: station, then the remote directory management
                ' feature, then login. The first one that fails decides the message returned.
                If (.StationId < 0) Then
                    DebugAppend(DatabaseResources.NoStationSelectedText)
                    Return New BooleanResult(False, DatabaseResources.NoStationSelectedText)
                ElseIf (Not .CanRemoteManageDirectory) Then
                    DebugAppend("Does not have Manage Directory feature")
                    Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
                ElseIf (.DirectoryDatabase Is Nothing) OrElse (.MyriadUser?.DirectoryPermissions Is Nothing) Then
                    DebugAppend("Not logged in")
                    Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
                End If

                ' The contact is read before the permission checks because its AllowLogin flag
                ' decides which permission applies.
                Dim contact = Await .DirectoryDatabase.ReadContactAsync(contactReference)
                If (contact Is Nothing) Then
                    DebugAppend("Contact could not be found")
                    Return New BooleanResult(False, PlayoutStringResources.ContactCouldNotBeFoundToBeDeletedText)
                End If
                ' Login-enabled contacts also need CanEditUsersAnywhere, and every contact needs
                ' CanEditContacts. For example, a user holding CanEditContacts but not
                ' CanEditUsersAnywhere is refused for a login-enabled contact.
                If (
                    contact.AllowLogin AndAlso
                    (.MyriadUser.DirectoryPermissions.CanEditUsersAnywhere = False)
                    ) Then
                    Return New BooleanResult(False, PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
                ElseIf (.MyriadUser.DirectoryPermissions.CanEditContacts = False) Then
                    Return New BooleanResult(False, PlayoutStringResources.DoNotHavePermissionsToDeleteContactsText)
                ElseIf (.MyriadCloudSubscription > 0) AndAlso
                    (String.Equals(contact.LoginName, "Administrator", StringComparison.InvariantCultureIgnoreCase)) Then
                    ' With a positive MyriadCloudSubscription, a contact named Administrator in
                    ' any letter case, such as "ADMINISTRATOR", cannot be tombstoned. The returned
                    ' message suggests disabling it instead.
                    DebugAppend("Cannot delete Admin account in Cloud")
                    Return New BooleanResult(False, PlayoutStringResources.CannotDeleteAdministratorAccountButCanDisableText)
                End If
                ' The attempt is logged before the call, so the log shows it even when the
                ' tombstone fails.
                .AddToLog(String.Format(PlayoutStringResources.TombstoningContactValueText, contact.Name))
                Try
                    Return Await .DirectoryDatabase.TombstoneContactAsync(contactReference, params)
                Catch ex As Exception
                    .AddToLog(String.Format(PlayoutStringResources.FailedToDeleteContactValueText, contact.Name, ex.ToString()))
                    Return New BooleanResult(False, ex)
                End Try
            End With

        Catch ex As Exception
            ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(False, ex)
        Finally
            DebugExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Returns the maximum allowed user accounts and the login-enabled contact count, with
    ''' Administrator and Guest passed to the count. Unlike tombstoning, this needs no directory
    ''' management feature or permission check, only a station and a login.
    ''' </summary>
    Public Async Function ReadDirectoryUserCounts() As Task(Of ObjectResult(Of DirectoryUserCounts)) Implements IDirectorySr.ReadDirectoryUserCounts
        DebugEnterMethod()
        Try
            Dim remoteConn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With remoteConn
                .UpdateMessageReceivedDate()
                If (.StationId < 0) Then
                    DebugAppend(DatabaseResources.NoStationSelectedText)
                    Return New ObjectResult(Of DirectoryUserCounts) With {
                        .FailMessage = DatabaseResources.NoStationSelectedText
                    }
                ElseIf (.DirectoryDatabase Is Nothing) OrElse
                        (.MyriadUser?.DirectoryPermissions Is Nothing) Then
                    DebugAppend("Not logged in")
                    Return New ObjectResult(Of DirectoryUserCounts) With {
                        .FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText
                    }
                End If

                Try
                    Dim reply As New DirectoryUserCounts
                    ' A zero or negative MaxUserCount is reported as 0, so -1 becomes 0 while 25
                    ' stays 25.
                    reply.MaximumNumberOfUserAccounts = If(remoteConn.MaxUserCount > 0, remoteConn.MaxUserCount, 0)
                    Dim rv = Await .DirectoryDatabase.ReadNumberLoginEnabledContactsAsync({"Administrator", "Guest"}.ToList)
                    ' When rv is Nothing, NumberCurrentlyEnabledUserAccounts keeps its default
                    ' value and the reply still succeeds.
                    If (rv IsNot Nothing) Then
                        reply.NumberCurrentlyEnabledUserAccounts = rv.Result
                    End If

                    Return New ObjectResult(Of DirectoryUserCounts)(reply)
                Catch ex As Exception
                    ' The text returned by ReportError becomes the failure message sent to the
                    ' caller.
                    Dim failMessage = ReportError(PlayoutStringResources.ReadingInfoFromDatabaseErrorText, ex)
                    Return New ObjectResult(Of DirectoryUserCounts)(failMessage, ex)
                End Try
            End With
        Catch ex As Exception
            Dim FailMessage = ReportError(RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of DirectoryUserCounts)(FailMessage, ex)
        Finally
            DebugExitMethod()
        End Try
    End Function

#End Region
#End Region
#End Region

End Class
