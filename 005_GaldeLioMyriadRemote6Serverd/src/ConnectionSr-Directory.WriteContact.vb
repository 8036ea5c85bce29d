' SignalR hub methods that save a directory contact for the remote connection making the call.
' WriteContact forwards to WriteContactWithParams with silent params. WriteContactWithParams finds
' the caller's connection from Context.ConnectionId and runs its guards in order: station,
' directory feature, login, contact validation, edit permission, the Cloud administrator rename
' rule and the user limit. It then copies the stored password hash onto the incoming contact and
' writes it. Failures come back as an IntegerResult of 0, usually with a message or exception;
' success returns the contact's Reference.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.DirectoryDatabase
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports AppLogItemStruct = GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    Public Async Function WriteContact(contact As Contact) As Task(Of IntegerResult) Implements IDirectorySr.WriteContact
        ' The callee forces SilentMode to True again, so only the other WriteParams settings
        ' matter for callers of either method.
        Return Await WriteContactWithParams(contact, New WriteParams With {.SilentMode = True})
    End Function

    Public Async Function WriteContactWithParams(contact As Contact, params As WriteParams) As Task(Of IntegerResult) Implements IDirectorySr.WriteContactWithParams
        ___BRDebug.EnterMethod2(DebugMode.Remote, "")

        If contact Is Nothing Then
            ' This guard sits before the Try, so it closes the debug trace itself; later paths
            ' rely on the Finally block.
            ___BRDebug.ExitMethod2(DebugMode.Remote, "No contact supplied")
            Return New IntegerResult(0, PlayoutStringResources.NoContactWasSuppliedText)
        End If

        ' Missing params are replaced with defaults so the SilentMode assignment below cannot
        ' dereference Nothing.
        If params Is Nothing Then params = New WriteParams

        'Debug messages currently not sent as no desktop to manage log data, but keep logging for server record
        params.SilentMode = True

        Try

            ' If the lookup throws or returns Nothing, the call on the next line fails and the
            ' outer Catch reports the connection error and returns 0.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            Dim thisRemoteConnection = remoteConnection

            thisRemoteConnection.UpdateMessageReceivedDate()

            ' A negative StationId means no station has been selected for this connection.
            If thisRemoteConnection.StationId < 0 Then
                ___BRDebug.Append(DatabaseResources.NoStationSelectedText, DebugMode.Remote, DebugIndent.None)
                Return New IntegerResult(0, DatabaseResources.NoStationSelectedText)
            End If

            If Not thisRemoteConnection.CanRemoteManageDirectory Then
                ___BRDebug.Append("Does not have Manage Directory feature", DebugMode.Remote, DebugIndent.None)
                Return New IntegerResult(0, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
            End If

            ' The null-conditional operator makes a missing MyriadUser yield Nothing permissions,
            ' so it counts as not logged in.
            If thisRemoteConnection.DirectoryDatabase Is Nothing OrElse CType(thisRemoteConnection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Remote, DebugIndent.None)
                Return New IntegerResult(0, GeneralResources.NotLoggedInText)
            End If

            Try
                ' Validation happens before the edit-permission check. A validation exception is
                ' logged with the contact's name and returned, not rethrown.
                Await thisRemoteConnection.DirectoryDatabase.ValidateContactAsync(contact, True)
            Catch ex As Exception
                thisRemoteConnection.AddToLog(String.Format(PlayoutStringResources.FailedToValidateContactValueText, contact.Name, ex.ToString), AppLogItemStruct.SourceTypeEnum.Directory, LoggingLevelEnum.Normal)
                Return New IntegerResult(0, ex)
            End Try

            ' The cast and dereference are safe here because the login guard above already
            ' returned when permissions were Nothing.
            If Not CType(thisRemoteConnection.MyriadUser, Contact).DirectoryPermissions.CanEditUsersAnywhere Then
                ___BRDebug.Append("Doesn't have CanEditUsersAnywhere permissions", DebugMode.Remote, DebugIndent.None)
                Return New IntegerResult(0, PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
            End If

            'If contact doesn't have login disabled, check can receive new login account
            If contact.AllowLogin Then

                ' This applies only to Cloud subscriptions editing an existing contact (Reference
                ' > 0). For example, a stored login "administrator" with a new login "Admin" is
                ' refused, because the stored name matches case-insensitively and the new one does
                ' not.
                If thisRemoteConnection.MyriadCloudSubscription > 0 AndAlso contact.Reference > 0 Then
                    ' For Cloud exisiting contact, if changed to Admin name then
                    ' check that new login is also admin
                    Dim loginNameResult = Await thisRemoteConnection.DirectoryDatabase.ReadContactLoginNameAsync(contact.Reference)
                    If loginNameResult?.Result > "" AndAlso String.Equals(loginNameResult.Result, "Administrator", StringComparison.InvariantCultureIgnoreCase) AndAlso Not contact.LoginName.Equals("Administrator", StringComparison.InvariantCultureIgnoreCase) Then
                        ___BRDebug.Append("Cannot rename Admin account in Cloud", DebugMode.Remote, DebugIndent.None)
                        Return New IntegerResult(0, PlayoutStringResources.CannotChangeLoginNameForAdministratorButCanDisableText)
                    End If
                End If

                ' A MaxUserCount of zero or less switches off the user-limit check.
                If (thisRemoteConnection.MaxUserCount > 0) Then

                    Dim requiredLogins As List(Of String) = New List(Of String)({"Administrator", contact.LoginName})

                    Dim loginResult = Await thisRemoteConnection.DirectoryDatabase.ReadNumberLoginEnabledContactsAsync(requiredLogins)
                    ' Example: with MaxUserCount 5, a count of 5 rejects the write. A count of 0
                    ' or a Nothing result lets it through.
                    If loginResult IsNot Nothing AndAlso loginResult.Result > 0 AndAlso loginResult.Result >= thisRemoteConnection.MaxUserCount Then
                        ___BRDebug.Append("Reached Max Users", DebugMode.Remote, DebugIndent.None)
                        Return New IntegerResult(0, String.Format(PlayoutStringResources.ReachedMaxUserAccountsSubscriptionAllowsText, thisRemoteConnection.MaxUserCount))
                    End If

                End If

            End If

            thisRemoteConnection.AddToLog(String.Format(PlayoutStringResources.WritingContactValueText, contact.Name), AppLogItemStruct.SourceTypeEnum.Directory, LoggingLevelEnum.Normal)

            ' For an existing contact, the stored PasswordMd5 replaces whatever the caller sent,
            ' so this call does not change the stored hash. A failed read is swallowed and the
            ' incoming value is kept.
            If contact.Reference > 0 Then

                Try
                    Dim readContact = Await thisRemoteConnection.DirectoryDatabase.ReadContactAsync(contact.Reference, True)
                    If readContact IsNot Nothing Then
                        contact.PasswordMd5 = readContact.PasswordMd5
                    End If
                Catch ex As Exception
                    'Do nothing, in case we're writing a new contact
                End Try
            End If

            Try
                ' A Nothing result or an unsuccessful result gives 0 with no message. Success
                ' returns contact.Reference as it stands after the write.
                Dim writeResult = Await thisRemoteConnection.DirectoryDatabase.WriteContactAsync(contact, params)
                If writeResult IsNot Nothing AndAlso writeResult.IsSuccess Then
                    Return New IntegerResult(contact.Reference)
                End If
                Return New IntegerResult(0)

            Catch ex As Exception
                thisRemoteConnection.AddToLog(String.Format(PlayoutStringResources.FailedToWriteContactValueText, contact.Name, ex.ToString), AppLogItemStruct.SourceTypeEnum.Directory, LoggingLevelEnum.Normal)
                Return New IntegerResult(0, ex)
            End Try

        Catch ex As Exception
            ' Any exception not caught by the inner handlers ends up here, including a failed
            ' connection lookup, and is reported under the connection error text.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New IntegerResult(0, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Remote, "")
        End Try

    End Function

End Class
