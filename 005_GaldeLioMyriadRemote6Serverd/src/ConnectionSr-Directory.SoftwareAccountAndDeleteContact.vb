' Hub methods that let a remote connection either create or re-key a software account, or delete a
' contact, in the directory database. Both look up the caller's connection state by SignalR
' connection id and refresh its last-message date. They then check station selection, the remote
' directory management feature, login and permission in that order, and return a result carrying a
' localised error text at the first failure instead of throwing. CreateSoftwareAccount generates a
' random key, applies it to an existing or new contact with that login name, and returns the key
' in plain form. DeleteContact chooses the permission it needs from the contact's login flag and
' refuses to delete the cloud Administrator login.
Imports System.Security.Cryptography

Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core

Imports Newtonsoft.Json

Imports prStrings = GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources

Partial Public Class ConnectionSr
  Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "ISecuritySr"


#Region "CreateSoftwareAccount"
  ''' <summary>Create a software account contact, or reset the secret key of an existing one, and return the new secret key</summary>
  Async Function CreateSoftwareAccount(loginName As String, fullName As String, requestedPermissions As List(Of String)) As Task(Of IDirectorySr.CreateAccountResult) Implements ISecuritySr.CreateSoftwareAccount
    Const THISMETHOD = "CreateSoftwareAccount"

    EnterMethod2(DebugMode.RemoteServer, "", THISMETHOD)

    ' A blank login name is rejected before any connection lookup; this return is outside the Try,
    ' so it must call ExitMethod2 itself.
    If String.IsNullOrWhiteSpace(loginName) Then
      ExitMethod2(DebugMode.RemoteServer, "No loginName supplied", THISMETHOD)
      Return New IDirectorySr.CreateAccountResult(sErrorDescription:=prStrings.NoLoginNameWasSuppliedText)
    End If

    Try
      ' Any exception from here on, including a failed lookup, falls to the outer Catch, which
      ' reports it as a connection-not-found error.
      Dim ec = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ec.UpdateMessageReceivedDate()

      ' A StationId below zero means no station is selected; zero passes this check.
      If ec.StationId < 0 Then
        Dim sLog = DatabaseResources.NoStationSelectedText

        Append(sLog, DebugMode.RemoteServer, DebugIndent.None)

        Return New IDirectorySr.CreateAccountResult(sErrorDescription:=DatabaseResources.NoStationSelectedText)
      End If


      If ec.CanRemoteManageDirectory = False Then
        Dim sLog = "Does not have Manage Directory feature"
        Append(sLog, DebugMode.RemoteServer, DebugIndent.None)

        Return New IDirectorySr.CreateAccountResult(sErrorDescription:=RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
      End If

      ' The ?. operator makes a missing MyriadUser count as not logged in, so the permission check
      ' below can dereference MyriadUser without its own null check.
      If ec.DirectoryDatabase Is Nothing OrElse ec.MyriadUser?.DirectoryPermissions Is Nothing Then
        Dim sLog = "Not logged in"
        Append(sLog, DebugMode.RemoteServer, DebugIndent.None)

        Return New IDirectorySr.CreateAccountResult(sErrorDescription:=Localisation.My.Resources.GeneralResources.NotLoggedInText)
      End If

      If ec.MyriadUser.DirectoryPermissions.CanEditUsersAnywhere = False Then
        Dim sLog = "Doesn't have CanEditUsersAnywhere permissions"
        Append(sLog, DebugMode.RemoteServer, DebugIndent.None)

        Return New IDirectorySr.CreateAccountResult(sErrorDescription:=prStrings.DontHaveCorrectPermissionsToEditUsersRemotelyText)

      End If

      'the unencrypted version is a random key. It's not truly unencrypted because it MUST be encrypted before being sent over the network and this is performed by WrapServerMethods() which adds the crypro prefix and suffix
      'will return unencrypted version (the ICallBack will encrypt)
      Dim keyBytes(15) As Byte
      ' Sixteen bytes from a cryptographic random generator form the secret key.
      Using rng = RandomNumberGenerator.Create()
        rng.GetBytes(keyBytes)
      End Using
      ' Each byte becomes two lowercase hex digits, giving a 32-character key; for example, bytes
      ' 0x0A then 0xFF start the key with "0aff".
      Dim unencryptedSecretKey = String.Concat(keyBytes.Select(Function(b) b.ToString("x2")))

      Dim existingContact = Await ec.DirectoryDatabase.ReadContactByLoginNameAsync(loginName, True)

      ' For an existing login name, only the password is replaced by the new key and the method
      ' returns here, so fullName and requestedPermissions are ignored on this path.
      If existingContact IsNot Nothing Then
        'how about just changing the password to the new one
        Try
          ' The plain key is passed for the password change, whereas the new-contact path stores
          ' the key's hash itself.
          If Await ec.DirectoryDatabase.ChangeUserPasswordAsync(existingContact.Reference, unencryptedSecretKey) = True Then
            Return New IDirectorySr.CreateAccountResult(unencryptedSecretKey)
          Else
            Return New IDirectorySr.CreateAccountResult(sErrorDescription:=prStrings.FailedToSaveResetThePasswordForTheContactErrorText)
          End If
        Catch ex As Exception
          ec.AddToLog(String.Format(prStrings.FailedToResetPasswordForContactValueText, loginName, ex.ToString), AppLogItemStruct.SourceTypeEnum.Directory, RemoteLogging.LoggingLevelEnum.Normal)

          Return New IDirectorySr.CreateAccountResult(ex)
        End Try

      End If

      Dim contact As Contact = ec.DirectoryDatabase.CreateNewContact(False)

      contact.Name = loginName
      contact.IsSoftwareAccount = True
      contact.LoginName = loginName

      ' The display name is fullName, or loginName when fullName is blank or Nothing.
      contact.Name = If(String.IsNullOrWhiteSpace(fullName), loginName, fullName)

      ' The account is enabled immediately and no password change is forced, so the returned key
      ' works for the first login.
      contact.LoginCanChangePassword = True
      contact.LoginMustChangePassword = False
      contact.LoginDisabled = False

      ' Only the MD5 hash of the key is stored on the contact; the plain key leaves this method
      ' only in the returned result.
      contact.PasswordMd5 = ModGeneral.GetMD5CheckSum(unencryptedSecretKey)

      ' Only the first requested permission is used, trimmed, as a security group name; a null
      ' list, an empty list or a null first entry gives Nothing. For example, {" Editors ", "X"}
      ' gives "Editors".
      Dim securityGroupName = If(requestedPermissions IsNot Nothing, requestedPermissions.FirstOrDefault()?.Trim(), Nothing)

      ' A blank or missing group name falls back to "Administrators".
      If String.IsNullOrWhiteSpace(securityGroupName) = True Then securityGroupName = "Administrators"

      If securityGroupName > "" Then
        Dim lSecurityGroups = Await ec.DirectoryDatabase.ReadSecurityGroupsAsync(True)

        If lSecurityGroups IsNot Nothing Then
          ' If no group has that name, SecurityGroup keeps whatever value CreateNewContact gave
          ' it, and creation still goes ahead.
          Dim securityGroup = lSecurityGroups.FirstOrDefault(Function(x) x.Name = securityGroupName)

          If securityGroup IsNot Nothing Then
            contact.SecurityGroup = securityGroup.Reference
          End If
        End If
      End If

      Try
        ' Validation reports failure by throwing; the exception is logged and returned before
        ' anything is written.
        Await ec.DirectoryDatabase.ValidateContactAsync(contact, True)
      Catch ex As Exception
        ec.AddToLog(String.Format(prStrings.FailedToValidateContactValueText, contact.Name, ex.ToString), AppLogItemStruct.SourceTypeEnum.Directory, RemoteLogging.LoggingLevelEnum.Normal)

        Return New IDirectorySr.CreateAccountResult(ex)
      End Try

      ec.AddToLog(String.Format(prStrings.WritingContactValueText, contact.Name), AppLogItemStruct.SourceTypeEnum.Directory, RemoteLogging.LoggingLevelEnum.Normal)

      Try
        ' A False result from the write returns a generic save error, while an exception is logged
        ' with its details and returned inside the result.
        If Await ec.DirectoryDatabase.WriteContactAsync(contact, True) = True Then

          Return New IDirectorySr.CreateAccountResult(unencryptedSecretKey)
        Else

          Return New IDirectorySr.CreateAccountResult(sErrorDescription:=prStrings.FailedToSaveNewContactErrorText)
        End If
      Catch ex As Exception
        ec.AddToLog(String.Format(prStrings.FailedToWriteContactValueText, contact.Name, ex.ToString), AppLogItemStruct.SourceTypeEnum.Directory, RemoteLogging.LoggingLevelEnum.Normal)

        Return New IDirectorySr.CreateAccountResult(ex)
      End Try

    Catch ex As Exception
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

      Return New IDirectorySr.CreateAccountResult(ex)
    Finally

      ExitMethod2(DebugMode.RemoteServer, "", THISMETHOD)

    End Try

  End Function
#End Region

#Region "DeleteContact"
  ''' <summary>
  ''' Deletes the contact with the given reference after the same connection, station, feature and
  ''' login checks used by CreateSoftwareAccount, returning False with a reason whenever it refuses.
  ''' </summary>
  Async Function DeleteContact(contactReference As Integer) As Task(Of BooleanResult) Implements ISecuritySr.DeleteContact
    'delete a user
    Const THISMETHOD = "DeleteContact"

    EnterMethod2(DebugMode.RemoteServer, "", THISMETHOD)

    ' Zero and negative references are rejected before the connection is looked up, with
    ' ExitMethod2 called directly because this is outside the Try.
    If contactReference <= 0 Then
      ExitMethod2(DebugMode.RemoteServer, "No ContactReference supplied", THISMETHOD)
      Return New BooleanResult(False, prStrings.ContactReferenceWasNotSuppliedText)
    End If

    Try
      Dim ec = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ec.UpdateMessageReceivedDate()

      If ec.StationId < 0 Then
        Dim sLog = DatabaseResources.NoStationSelectedText

        Append(sLog, DebugMode.RemoteServer, DebugIndent.None)

        Return New BooleanResult(False, DatabaseResources.NoStationSelectedText)
      End If

      If ec.CanRemoteManageDirectory = False Then
        Dim sLog = "Does not have Manage Directory feature"
        Append(sLog, DebugMode.RemoteServer, DebugIndent.None)

        Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
      End If

      If ec.DirectoryDatabase Is Nothing OrElse ec.MyriadUser?.DirectoryPermissions Is Nothing Then
        Dim sLog = "Not logged in"

        Append(sLog, DebugMode.RemoteServer, DebugIndent.None)

        Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
      End If

      ' The contact is read first so that the permission and Administrator checks can inspect it,
      ' and so that a missing contact gets its own message.
      Dim accountToDelete = Await ec.DirectoryDatabase.ReadContactAsync(contactReference, True)

      If accountToDelete Is Nothing Then
        Dim sLog = "Contact could not be found"
        Append(sLog, DebugMode.RemoteServer, DebugIndent.None)

        Return New BooleanResult(False, prStrings.ContactCouldNotBeFoundToBeDeletedText)
      End If

      ' Contacts that allow login need CanEditUsersAnywhere, and all other contacts need
      ' CanEditContacts; these two refusals return without writing a debug line.
      If accountToDelete.AllowLogin Then
        'software account
        If ec.MyriadUser.DirectoryPermissions.CanEditUsersAnywhere = False Then
          'don't have permission to remove a software account
          Return New BooleanResult(False, prStrings.DontHaveCorrectPermissionsToEditUsersRemotelyText)
        End If

      Else
        'personal contact can be deleted if you have CanEditContacts permission
        If ec.MyriadUser.DirectoryPermissions.CanEditContacts = False Then
          Return New BooleanResult(False, prStrings.DoNotHavePermissionsToDeleteContactsText)
        End If

      End If

      ' On any subscription above NotInCloud, the login name "Administrator" in any letter case,
      ' such as "ADMINISTRATOR", cannot be deleted; this runs only after the permission checks
      ' have passed.
      If ec.MyriadCloudSubscription > CloudSubscriptionEnum.NotInCloud AndAlso String.Equals(accountToDelete.LoginName, "Administrator", StringComparison.InvariantCultureIgnoreCase) Then
        Dim sLog = "Cannot delete Admin account in Cloud"
        Append(sLog, DebugMode.RemoteServer, DebugIndent.None)

        Return New BooleanResult(False, prStrings.CannotDeleteAdministratorAccountButCanDisableText)
      End If

      ec.AddToLog(String.Format(prStrings.DeletingContactValueText, accountToDelete.Name), AppLogItemStruct.SourceTypeEnum.Directory, RemoteLogging.LoggingLevelEnum.Normal)

      Try
        ' The BooleanResult from the database is returned unchanged; only an exception is logged
        ' here and wrapped in a False result.
        Return Await ec.DirectoryDatabase.DeleteContactAsync(contactReference)
      Catch ex As Exception
        ec.AddToLog(String.Format(prStrings.FailedToDeleteContactValueText, accountToDelete.Name, ex.ToString), AppLogItemStruct.SourceTypeEnum.Directory, RemoteLogging.LoggingLevelEnum.Normal)

        Return New BooleanResult(False, ex)
      End Try
    Catch ex As Exception
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

      Return New BooleanResult(False, ex)
    Finally

      ' The Finally block runs ExitMethod2 on every path inside the Try, including the early
      ' permission refusals.
      ExitMethod2(DebugMode.RemoteServer, "", THISMETHOD)

    End Try

  End Function
#End Region

#End Region

End Class
