Imports GaldeLio.Directory6
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Security.Claims
Imports System.Web.Http
Imports System.Web.Http.Description

Namespace Connections.Api

Public Class SecurityController
    Inherits System.Web.Http.ApiController


    ''' <summary>
    ''' Read the list of Security Groups that are available
    ''' </summary>
    ''' <returns>The list of Security Groups that are available, or the error reading or parsing them if it goes wrong</returns>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    Public Async Function ReadSecurityGroups() As Task(Of ObjectResult(Of List(Of SecurityGroup)))

        'Check user has permission
        Dim listResult As ObjectResult(Of List(Of SecurityGroup))

        Dim CurrentUser As MyriadUser = Nothing
        Dim CallerId As ClaimsIdentity = TryCast(Me.User.Identity, ClaimsIdentity)
        If CallerId IsNot Nothing Then
            CurrentUser = GetAsMyriadUser(AuthorizedOpenApiConnections.GetValidatedUserInfo(CallerId)?.User)
            If CurrentUser Is Nothing Then
                Return New ObjectResult(Of List(Of SecurityGroup)) With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
            Else
                If CurrentUser.IsSystemAccount = False AndAlso CurrentUser.DirectoryPermissions.CanEditUsers = False Then
                    Return New ObjectResult(Of List(Of SecurityGroup)) With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.UserDoesNotHavePermissionToEditUsersSoCannotReadSecurityGroupsText}
                End If
            End If
        End If

        'Read the list of Security Groups from the Directory Database
        Try

            'Send a "ReadSecurityGroups()" request to the Directory Database
            Dim sgList As List(Of SecurityGroup) = Await My.Application.DirectoryDatabase.ReadSecurityGroupsAsync(True)

            'Return the list of Security Groups as an ObjectResult in the reply
            listResult = New ObjectResult(Of List(Of SecurityGroup))(sgList)

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("reading the list of Contacts that have a specified email address", ex, True)
            Return New ObjectResult(Of List(Of SecurityGroup))(ex) With {.FailMessage = failMessage}
        End Try

        'Done OK
        Return listResult

    End Function


    ''' <summary>
    ''' Change User's Password API Function - requires either developer API key or user permission tokens
    ''' </summary>
    ''' <param name="loginName">The LoginName of the User whose password we want to change</param>
    ''' <param name="newPassword">The new, plain text password that should be set for the user</param>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function ChangeUserPassword(loginName As String, newPassword As String) As Task(Of BooleanResult)

        'Read the user from the database
        Dim contact As Contact
        Try
            contact = Await My.Application.DirectoryDatabase.ReadContactByLoginNameAsync(loginName, True)
            If contact Is Nothing Then Return New BooleanResult With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.UserNotFoundText}

            'Check that the currently signed in user is allowed to change this user's password when the security settings are applied
            Dim userThatIsBeingEdited As Contact = contact

            Dim CurrentUser As MyriadUser = Nothing
            Dim CallerId As ClaimsIdentity = TryCast(Me.User.Identity, ClaimsIdentity)
            If CallerId IsNot Nothing Then
                CurrentUser = GetAsMyriadUser(AuthorizedOpenApiConnections.GetValidatedUserInfo(CallerId)?.User)
                If CurrentUser Is Nothing Then
                    Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                Else
                    'The current user can change their own password even without special permission - otherwise they need to be Administrator or the account to be changed to be System
                    If String.Equals(loginName, CurrentUser.LoginName, StringComparison.InvariantCultureIgnoreCase) = False AndAlso CurrentUser.IsSystemAccount = False AndAlso CurrentUser.DirectoryPermissions.CanEditUsers = False Then
                        Return New BooleanResult With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.UserNoPermissionChangePasswordForOtherUsersText}
                    End If
                End If
            End If


            'Call the Directory Database to change the user's password
            Dim passwordChanged As Boolean = Await My.Application.DirectoryDatabase.ChangeUserPasswordAsync(userThatIsBeingEdited.Reference, newPassword, True, True)

            'Log the success of this API call in the Application Log (may be useful in debugging
            If passwordChanged Then RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadRemote6.Core.My.Resources.RESStringResources.ChangedPasswordForUserViaRESTAPIText, loginName))

            'Return success
            Return New BooleanResult(passwordChanged)

        Catch ex As Exception
            ___BRDebug.ReportError("finding the user in the user database", ex, True)
            Return New BooleanResult(ex) With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.FindingUserInDatabaseErrorText}
        End Try

    End Function


    ''' <summary>
    ''' Creates and returns a security token that can be used to query, read and update an individual user's
    ''' account on the server. MUST be called using the Developer's API Key.
    ''' </summary>
    ''' <param name="loginName">The LoginName of the User for whom we want to create a new security token</param>
    ''' <param name="tokenName">The Name of the Token - useful for newer identifying different tokens later - caller chooses a meaningful name here</param>
    ''' <param name="tokenType">The type of token to issue - either read-only or read-write</param>
    ''' <param name="requestedDurationSeconds">The requested validity duration (in seconds) to assign to this token - the actual duration may
    ''' be less than this or, perhaps, a lot less than this if the Server hosting the user's database has different limits</param>
    ''' <returns>A new User Security Token (if successful) that can be used by the caller to access the user's account</returns>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function IssueUserSecurityToken(loginName As String, tokenName As String, tokenType As DirectoryDatabase.UserSecurityTokenTypeEnum, requestedDurationSeconds As Long) As Task(Of ObjectResult(Of UserSecurityToken))

        Try

            'Check that the currently signed in user is allowed to download user information for the specified LoginName 
            Dim CurrentUser As MyriadUser = Nothing
            Dim CallerId As ClaimsIdentity = TryCast(Me.User.Identity, ClaimsIdentity)
            If CallerId IsNot Nothing Then
                CurrentUser = GetAsMyriadUser(AuthorizedOpenApiConnections.GetValidatedUserInfo(CallerId)?.User)
                If CurrentUser Is Nothing Then
                    Return New ObjectResult(Of UserSecurityToken) With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                Else
                    If String.Equals(loginName, CurrentUser.LoginName, StringComparison.InvariantCultureIgnoreCase) = False AndAlso CurrentUser.IsSystemAccount = False AndAlso CurrentUser.DirectoryPermissions.CanEditUsers = False Then
                        Return New ObjectResult(Of UserSecurityToken) With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.UserNoPermissionToIssueTokensForOtherUsersText}
                    End If
                End If
            End If

            'Check that the user exists
            Dim contact As Contact = Await My.Application.DirectoryDatabase.ReadContactByLoginNameAsync(loginName, True)
            If contact Is Nothing Then Return New ObjectResult(Of UserSecurityToken) With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.UserNotFoundText}

            'Check the requested Token Duration
            Dim duration As TimeSpan = TimeSpan.FromSeconds(requestedDurationSeconds)
            If duration > TimeSpan.FromDays(3650) Then duration = TimeSpan.FromDays(3650)

            'Issue the security token and return it to the caller
            Dim result As ObjectResult(Of UserSecurityToken) = Await My.Application.DirectoryDatabase.IssueUserSecurityTokenAsync(New IssueUserSecurityTokenParams(contact.GUID, tokenName, tokenType, duration, CurrentUser?.LoginName))

            'Log the failure or success of this API call in the Application Log (may be useful in debugging
            If result.FailOrExceptionMessage() > "" Then
                RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.FAILEDToIssueUserSecurityTokenForUserViaRESTAPIErrorText, loginName))
            Else
                RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.IssuedUserTokenForUserViaRESTAPIText, loginName))
            End If

            'Return result
            Return result

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("finding the user in the user database", ex, True)
            Return New ObjectResult(Of UserSecurityToken)(ex) With {.FailMessage = failMessage}
        End Try

    End Function


    ''' <summary>
    ''' Deletes a User Security Token from the database - uses the developer API key, or another user's security token
    ''' </summary>
    ''' <param name="token">The token (as a hex-string) of the item to delete</param>
    ''' <returns>True if the item was successfully deleted from the database</returns>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function DeleteUserSecurityToken(token As String) As Task(Of BooleanResult)

        Try

            Dim userValidatedResult = Await My.Application.DirectoryDatabase.ReadUserByValidTokenAsync(token, False, False)
            If userValidatedResult.FailOrExceptionMessage() > "" Then Return New BooleanResult(userValidatedResult)

            'Check that the currently signed in user is allowed to delete this token
            Dim CurrentUser As MyriadUser = Nothing
            Dim CallerId As ClaimsIdentity = TryCast(Me.User.Identity, ClaimsIdentity)
            If CallerId IsNot Nothing Then
                CurrentUser = GetAsMyriadUser(AuthorizedOpenApiConnections.GetValidatedUserInfo(CallerId)?.User)
                If CurrentUser Is Nothing Then
                    Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                Else
                    If userValidatedResult.Result.UserGuid <> CurrentUser.GUID AndAlso CurrentUser.IsSystemAccount = False AndAlso CurrentUser.DirectoryPermissions.CanEditUsers = False Then
                        Return New BooleanResult With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.UserNoPermissionToEditTokensForOtherUsersText}
                    End If
                End If
            End If

            'Delete the Security Token from the database
            Dim result As BooleanResult = Await My.Application.DirectoryDatabase.DeleteUserSecurityTokenAsync(New DeleteTokenParams(token, CurrentUser?.LoginName))

            'Log the failure or success of this API call in the Application Log (may be useful in debugging
            If result.FailOrExceptionMessage() > "" Then
                RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.FailedToDeleteUserSecurityTokenForUserViaRESTAPIText, userValidatedResult.Result.LoginName))
            Else
                RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.DeletedUserTokenViaRESTAPIText, userValidatedResult.Result.LoginName))

                'Remove the token from the cache
                AuthorizedOpenApiConnections.RemoveValidatedUserInfo(token)
            End If

            'Done OK
            Return result

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("finding the user in the user database", ex, True)
            Return New BooleanResult(ex) With {.FailMessage = failMessage}
        End Try

    End Function


    ''' <summary>
    ''' Revokes a User Security Token in the database - uses the developer API key, or another user's security token
    ''' </summary>
    ''' <param name="token">The token (as a hex-string) of the item to revoke</param>
    ''' <returns>True if the item was successfully revoked in the database</returns>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function RevokeUserSecurityToken(token As String) As Task(Of BooleanResult)

        Try

            Dim userValidatedResult = Await My.Application.DirectoryDatabase.ReadUserByValidTokenAsync(token, False, False)
            If userValidatedResult.FailOrExceptionMessage() > "" Then Return New BooleanResult(userValidatedResult)

            'Check that the currently signed in user is allowed to revoke this token
            Dim CurrentUser As MyriadUser = Nothing
            Dim CallerId As ClaimsIdentity = TryCast(Me.User.Identity, ClaimsIdentity)
            If CallerId IsNot Nothing Then
                CurrentUser = GetAsMyriadUser(AuthorizedOpenApiConnections.GetValidatedUserInfo(CallerId)?.User)
                If CurrentUser Is Nothing Then
                    Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                Else
                    If userValidatedResult.Result.UserGuid <> CurrentUser.GUID AndAlso CurrentUser.IsSystemAccount = False AndAlso CurrentUser.DirectoryPermissions.CanEditUsers = False Then
                        Return New BooleanResult With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.UserNoPermissionToEditTokensForOtherUsersText}
                    End If
                End If
            End If

            'Revoke the Security Token in the database
            Dim result As BooleanResult = Await My.Application.DirectoryDatabase.RevokeUserSecurityTokenAsync(New RevokeTokenParams(token, CurrentUser?.LoginName))

            'Log the failure or success of this API call in the Application Log (may be useful in debugging
            If result.FailOrExceptionMessage() > "" Then
                RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.FailedToRevokeUserSecurityTokenViaRESTAPIText, userValidatedResult.Result.LoginName))
            Else
                RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.RevokedUserTokenViaRESTAPIText, userValidatedResult.Result.LoginName))

                'Remove the token from the cache
                AuthorizedOpenApiConnections.RemoveValidatedUserInfo(token)
            End If

            'Done OK
            Return result

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("finding the user in the user database", ex, True)
            Return New BooleanResult(ex) With {.FailMessage = failMessage}
        End Try

    End Function


    ''' <summary>
    ''' Sets the Security Group that is applied to the specified User
    ''' </summary>
    ''' <param name="loginName">The LoginName of the user for which to set the group</param>
    ''' <param name="securityGroup">The SecurityGroupGuid of the Security Group to assign to this user</param>
    ''' <returns>True if the change was successfully applied to the Directory Database on the server</returns>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function WriteContactSecurityGroup(loginName As String, securityGroup As Guid) As Task(Of BooleanResult)

        Try

            'Check that the currently signed in user is allowed to change the user's security group
            Dim CurrentUser As MyriadUser = Nothing
            Dim CallerId As ClaimsIdentity = TryCast(Me.User.Identity, ClaimsIdentity)
            If CallerId IsNot Nothing Then
                CurrentUser = GetAsMyriadUser(AuthorizedOpenApiConnections.GetValidatedUserInfo(CallerId)?.User)
                If CurrentUser Is Nothing Then
                    Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                Else
                    If CurrentUser.IsSystemAccount = False AndAlso CurrentUser.DirectoryPermissions.CanEditUsers = False Then
                        Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.UserDoesNotHavePermissionToEditUsersText}
                    End If
                End If
            End If

            'Read the user from the Directory Database
            Dim contact As Contact = Await My.Application.DirectoryDatabase.ReadContactAsync(loginName, True)
            If contact Is Nothing Then Return New BooleanResult With {.FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.UserNotFoundText}

            'Read the list of Security Groups from the Directory Database
            Dim sgList As List(Of SecurityGroup) = Await My.Application.DirectoryDatabase.ReadSecurityGroupsAsync(True)
            If sgList Is Nothing Then Return New BooleanResult With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.SecurityGroupsCouldNotBeReadFromDatabaseText}
            Dim sgBeingSet As SecurityGroup = sgList.FirstOrDefault(Function(sg) sg.Guid = securityGroup)
            If sgBeingSet Is Nothing Then Return New BooleanResult With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.SpecifiedSecurityGroupCouldNotBeFoundText}

            'Set the security group that is applied to this Contact
            contact.SecurityGroup = sgBeingSet.Reference

            'Store the Contact object in the database
            Dim success As Boolean = Await My.Application.DirectoryDatabase.WriteContactAsync(contact, True)

            'Log the success of this API call in the Application Log (may be useful in debugging
            If success Then RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.ChangedSecurityGroupViaRESTAPIText, loginName, sgBeingSet.Description))

            'Return indication of success or failure to the caller
            Return New BooleanResult(success)

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("finding the user in the user database", ex, True)
            Return New BooleanResult(ex) With {.FailMessage = failMessage}
        End Try

    End Function


    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    <ApiExplorerSettings(IgnoreApi:=True)>
    Public Async Function CreateAdministratorAccount(loginName As String, newPassword As String, Optional emailAddress As String = "") As Task(Of BooleanResult)

        Try

            'Check that this user account doesn't already exist...
            Dim existingContact As Contact = Await My.Application.DirectoryDatabase.ReadContactByLoginNameAsync(loginName, True)
            If existingContact IsNot Nothing Then
                RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.RejectedRequestToCreateNewAdminUserViaRESTAPILoginNameExistsText, loginName))
                Return New BooleanResult With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.ThatUserAlreadyExistsErrorText}
            End If

            'Create a new, blank contact in the database
            Dim newContact As Contact = My.Application.DirectoryDatabase.CreateNewContact(False)
            With newContact
                .AllowLogin = True
                .LoginDisabled = False
                .Name = loginName
                .LoginName = loginName
                .Email1 = emailAddress
                .PasswordMd5 = GetMD5CheckSum(newPassword)
                .LoginMustChangePassword = False
            End With

            'Put this user into one of the Administrator groups
            Dim sgList = Await My.Application.DirectoryDatabase.ReadSecurityGroupsByNameAsync("Administrators", False)
            newContact.SecurityGroup = CInt(If(sgList?.FirstOrDefault()?.Reference Is Nothing, 0, sgList?.FirstOrDefault()?.Reference))

            'Store the new user in the database
            Dim success As Boolean = Await My.Application.DirectoryDatabase.WriteContactAsync(newContact, True)

            'Log the success of this API call in the Application Log (may be useful in debugging
            If success Then RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.CreatedNewAdministratorViaRESTAPIText, loginName))

            'Return success
            Return New BooleanResult(success)

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("creating a new Administrator user in the user database", ex, True)
            Return New BooleanResult(ex) With {.FailMessage = failMessage}
        End Try

    End Function


    ''' <summary>
    ''' Read all of the Contacts with the specified email address - uses the developer API key, or another user's
    ''' security token
    ''' </summary>
    ''' <param name="emailAddress">The EmailAddress that we'd like to search for within the user database</param>
    ''' <returns>List(of Contacts) that have the email address in either the primary or secondary email fields</returns>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
    Public Async Function ReadContactsByEmailAddress(emailAddress As String) As Task(Of ObjectResult(Of List(Of Contact)))

        Try

            'Check that the currently signed in user is allowed to read contacts by email address
            Dim CurrentUser As MyriadUser = Nothing
            Dim CallerId As ClaimsIdentity = TryCast(Me.User.Identity, ClaimsIdentity)
            If CallerId IsNot Nothing Then
                CurrentUser = GetAsMyriadUser(AuthorizedOpenApiConnections.GetValidatedUserInfo(CallerId)?.User)
                If CurrentUser Is Nothing Then
                    Return New ObjectResult(Of List(Of Contact)) With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                Else
                    If CurrentUser.IsSystemAccount = False AndAlso CurrentUser.DirectoryPermissions.CanEditUsers = False Then
                        Return New ObjectResult(Of List(Of Contact)) With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.UserDoesNotHavePermissionToEditUsersSoCannotSearchByIPAddressText}
                    End If
                End If
            End If

            'Read the list of Contacts that have this email address
            Dim result As ObjectResult(Of List(Of Contact)) = Await My.Application.DirectoryDatabase.ReadContactsByEmailAddressAsync(emailAddress)
            If result?.Result IsNot Nothing Then
                For Each cnt In result.Result
                    cnt.PermissionsCollection = Nothing
                    cnt.DirectoryPermissions = Nothing
                Next
            End If
            Return result

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("reading the list of Contacts that have a specified email address", ex, True)
            Return New ObjectResult(Of List(Of Contact))(ex) With {.FailMessage = failMessage}
        End Try

    End Function


    ''' <summary>
    ''' Sets the Stream URL for the selected user - requires either developer API key or user permission tokens
    ''' </summary>
    ''' <param name="reference">The Reference number of the user that we wish to update with a new Stream URL</param>
    ''' <param name="streamUrl">The url to which users should connect to listen to this Stream of media on a remote device</param>
    ''' <returns>True if successful</returns>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function WriteContactStreamUrl(reference As Integer, Optional streamUrl As String = Nothing) As Task(Of BooleanResult)

        Try

            'Check that the currently signed in user is allowed to update a contact's stream info
            Dim CurrentUser As MyriadUser = Nothing
            Dim CallerId As ClaimsIdentity = TryCast(Me.User.Identity, ClaimsIdentity)
            If CallerId IsNot Nothing Then
                CurrentUser = GetAsMyriadUser(AuthorizedOpenApiConnections.GetValidatedUserInfo(CallerId)?.User)
                If CurrentUser Is Nothing Then
                    Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                Else
                    If CurrentUser.IsSystemAccount = False AndAlso CurrentUser.DirectoryPermissions.CanEditUsers = False Then
                        Return New BooleanResult With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.UserDoesNotHavePermissionToEditUsersSoCannotUpdateTheirStreamInfoText}
                    End If
                End If
            End If

            'Try to read the GUID and name of the user that we're trying to modify
            Dim userNameAndGuid = Await My.Application.DirectoryDatabase.ReadContactNameAsync(reference, True)
            If String.IsNullOrWhiteSpace(userNameAndGuid.Item1) Then Return New BooleanResult(False) With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.CouldNotFindThatContactInTheDatabaseText}

            'Try to write the new Stream Url to the user's record in the database - (if the caller isn't suitably authorised, then the directory database will return the error when running the *WriteContactStreamUrlAsync() function below)
            Dim success = Await My.Application.DirectoryDatabase.WriteContactStreamUrlAsync(reference, streamUrl)

            'Log the success of this API call in the Application Log (may be useful in debugging
            If success?.Result Then RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.SetStreamURLForContactViaRESTAPIText, userNameAndGuid.Item1, streamUrl))

            'Done OK
            Return success

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("updating the user's Stream Url in the user database", ex, True)
            Return New BooleanResult(ex) With {.FailMessage = failMessage}
        End Try

    End Function


    ''' <summary>
    ''' Deletes a User from the Directory Database
    ''' </summary>
    ''' <param name="loginName">The LoginName of the entry/user to be deleted</param>
    ''' <returns>True if successful, or false if problem</returns>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    <ApiExplorerSettings(IgnoreApi:=True)>
    Public Async Function DeleteUser(loginName As String) As Task(Of BooleanResult)

        Try

            'Check that the currently signed in user is allowed to delete a user
            Dim CurrentUser As MyriadUser = Nothing
            Dim CallerId As ClaimsIdentity = TryCast(Me.User.Identity, ClaimsIdentity)
            If CallerId IsNot Nothing Then
                CurrentUser = GetAsMyriadUser(AuthorizedOpenApiConnections.GetValidatedUserInfo(CallerId)?.User)
                If CurrentUser Is Nothing Then
                    Return New BooleanResult With {.FailMessage = "User not authenticated"}
                Else
                    If CurrentUser.IsSystemAccount = False AndAlso CurrentUser.DirectoryPermissions.CanEditUsers = False Then
                        Return New BooleanResult With {.FailMessage = "User does not have permission to edit users so cannot delete accounts"}
                    End If
                End If
            End If

            'Read the User object from the database..
            Dim contact As Contact = Await My.Application.DirectoryDatabase.ReadContactByLoginNameAsync(loginName, True)
            If contact Is Nothing Then Return New BooleanResult With {.FailMessage = "User not found"}

            'Send request to the Directory to delete the object
            Dim result As BooleanResult = Await My.Application.DirectoryDatabase.DeleteContactAsync(contact.Reference)

            'Log the failure or success of this API call in the Application Log (may be useful in debugging
            Dim logMessage As String
            If CommonMethods.IsSuccess(result) = True Then
                logMessage = String.Format("Deleted user '{0}' via REST API.", loginName)
            Else
                logMessage = String.Format("Failed to delete user '{0}' via REST API - {1}", loginName, result?.FailOrExceptionMessage())
            End If
            RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Okay_Status_Red, logMessage)

            'Done
            Return New BooleanResult(result)

        Catch ex As Exception
            Dim failMessage As String = ___BRDebug.ReportError("deleting a user from the user database", ex, True)
            Return New BooleanResult(ex) With {.FailMessage = failMessage}
        End Try

    End Function

End Class

End Namespace
