' Stand-in for the maker's GaldeLio.Directory6 library (directory and security database client, not
' served by any registry): the directory jobs part 005's directory pieces run -- contacts read,
' validated, written, tombstoned and deleted, contact categories and security groups with their
' last-modified dates (categories in ResNewsDirCategories.vb), permissions of groups and contacts, user security tokens, user parameters, event
' history (the application areas and events registered are those the stored events use), elements
' modified since a date and the directory settings. No
' directory server runs here: what callers write is kept in memory by the open directory and read
' back; what nothing wrote reads as empty. A contact read or validated carries the permissions of its
' security group (the directory's Administrators group grants every one), as a permission list and as
' its directory permissions.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports GaldeLio.Common6

Namespace GaldeLio.Directory6

    Partial Public Class Contact
        Public Property GUID As Guid = Guid.NewGuid
        Public Property IsSoftwareAccount As Boolean
        Public Property LoginCanChangePassword As Boolean
        Public Property LoginMustChangePassword As Boolean
        Public Property LoginDisabled As Boolean
        Public Property BrPassword As String = ""
        Public Property StreamUrl As String = ""
        Public Property IsDeleted As Boolean
        Public Property LastModifiedUtc As Date = Date.UtcNow

        Public Sub CloneInto(target As Contact)
            If target Is Nothing Then Exit Sub
            For Each p In GetType(Contact).GetProperties().Where(Function(x) x.CanRead AndAlso x.CanWrite AndAlso x.GetIndexParameters().Length = 0)
                p.SetValue(target, p.GetValue(Me))
            Next
        End Sub
    End Class

    Partial Public Class SecurityGroup
        Public Property Permissions As New PermissionsList
        Public Property LastModifiedUtc As Date = Date.UtcNow
    End Class

    Partial Public Class DirectoryPermissions
        Public Property CanEditUsersAnywhere As Boolean
        Public Property CanEditUsers As Boolean
        Public Property CanEditContacts As Boolean
        Public Property CanEditDirectorySettings As Boolean
        Public Property CanViewUserHistory As Boolean
    End Class

    Partial Public Class EventItem
        Public Property WindowsLogin As String = ""
        Public Property ComputerName As String = ""
        Public Property StationName As String = ""
        Public Property ApplicationAreaId As Integer
        Public Property ItemReference As String = ""
        Public Property AffectedHourUtc As Date?
    End Class

    ''' <summary>A choice in a filter (key and caption).</summary>
    Public Class BrComboBoxItem
        Public Property Key As Integer
        Public Property Value As String = ""
    End Class

    Public Enum EventTypeFilterEnum
        None
        Information
        Warning
        [Error]
    End Enum

    ''' <summary>What an event history search filters on; Nothing leaves a filter out.</summary>
    Public Class EventsSearchParams
        Public Property ApplicationArea As BrComboBoxItem
        Public Property LogEvent As BrComboBoxItem
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public Property Contact As BrComboBoxItem
        Public Property Computer As BrComboBoxItem
        Public Property StationName As String
        Public Property Notes As String
        Public Property NotesIsWholeWord As Boolean
        Public Property EventType As BrComboBoxItem
        Public Property AffectedHourUtc As Date?
        Public Property ItemReference As String
        Public Property SuccessType As DirectoryEventStatusEnum?
    End Class

    Partial Public Class PermissionsList
        Public ReadOnly Property Items As New List(Of String)
        ''' <summary>True for a list that grants every permission (the Administrators group's).</summary>
        Public Property GrantsAll As Boolean

        Public Function Grants(permissionName As String) As Boolean
            Return GrantsAll OrElse Items.Contains(permissionName, StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>Sets each Boolean permission of the target to whether the list grants it, by its name after the prefix ("Directory.CanEditUsers").</summary>
        Public Sub ApplyTo(target As Object, prefix As String)
            For Each p In target.GetType().GetProperties().Where(Function(x) x.CanWrite AndAlso x.PropertyType Is GetType(Boolean))
                p.SetValue(target, Grants(prefix & p.Name))
            Next
        End Sub
    End Class

    Partial Public Class DirectorySettings
        ''' <summary>Takes the sign-in provider settings (multi-factor) of <paramref name="source"/>.</summary>
        Public Sub CopyAuthSettings(source As DirectorySettingsClass)
            If source Is Nothing Then Exit Sub
            IsMFAEnabled = source.IsMFAEnabled
            IsMFAEnabledLocalAuth = source.IsMFAEnabledLocalAuth
            IsMFAEnabledRemoteAuth = source.IsMFAEnabledRemoteAuth
            IsMFARequiredRemoteAuth = source.IsMFARequiredRemoteAuth
        End Sub
    End Class

    Partial Public Class DirectoryDatabase

        ''' <summary>A user's parameters as a client sends them (sealed with the session).</summary>
        Public Class UserParameters
            Public Property Reference As Integer
            Public Property MetaChecksum1 As String = ""
            Public Property MetaChecksum2 As String = ""
        End Class

        Private Shared ReadOnly _SettingsByDatabase As New Dictionary(Of String, DirectorySettingsClass)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _Tokens As New List(Of UserSecurityToken)
        Private _SecurityGroupsModifiedUtc As Date

        ''' <summary>Adds the contact categories changed since the date (ResNewsDirCategories.vb).</summary>
        Partial Private Sub AddContactCategoriesModifiedSince(sinceUtc As Date, result As List(Of DirectoryElementModifiedSinceResult))
        End Sub

        Private Function FindContact(predicate As Func(Of Contact, Boolean)) As Contact
            SyncLock _Contacts
                Return _Contacts.FirstOrDefault(predicate)
            End SyncLock
        End Function

        ''' <summary>Gives the contact the permissions of its security group (none when it is in none) and returns it.</summary>
        Private Function WithGroupPermissions(contact As Contact) As Contact
            If contact Is Nothing Then Return Nothing
            contact.PermissionsCollection = If(ReadSecurityGroupPermissionsAsync(contact.SecurityGroup, True).Result, New PermissionsList)
            contact.DirectoryPermissions = New DirectoryPermissions
            contact.PermissionsCollection.ApplyTo(contact.DirectoryPermissions, "Directory.")
            Return contact
        End Function

        Public Function ReadContactAsync(contactGuid As Guid, silentMode As Boolean) As Task(Of Contact)
            Return Task.FromResult(WithGroupPermissions(FindContact(Function(c) c.GUID = contactGuid)))
        End Function

        Public Function ReadContactLoginNameAsync(contactReference As Integer) As Task(Of StringResult)
            Dim contact = FindContact(Function(c) c.Reference = contactReference)
            If contact Is Nothing Then Return Task.FromResult(New StringResult(New KeyNotFoundException($"No contact has reference {contactReference}")))
            Return Task.FromResult(New StringResult(contact.LoginName))
        End Function

        ''' <summary>The contacts that may log in, leaving out those whose login names are listed.</summary>
        Public Function ReadNumberLoginEnabledContactsAsync(excludedLoginNames As List(Of String)) As Task(Of IntegerResult)
            SyncLock _Contacts
                Return Task.FromResult(New IntegerResult(_Contacts.Where(Function(c) c.AllowLogin AndAlso Not c.LoginDisabled AndAlso Not c.IsDeleted AndAlso
                    Not (excludedLoginNames?.Any(Function(n) String.Equals(n, c.LoginName, StringComparison.OrdinalIgnoreCase))).GetValueOrDefault).Count))
            End SyncLock
        End Function

        Public Function CreateNewContact(silentMode As Boolean) As Contact
            Return New Contact With {.GUID = Guid.NewGuid}
        End Function

        ''' <summary>Throws when the contact cannot be written: no name, a login without a login name, or a login name another contact has.</summary>
        Public Function ValidateContactAsync(contact As Contact, silentMode As Boolean) As Task
            If contact Is Nothing Then Throw New ArgumentNullException(NameOf(contact))
            If String.IsNullOrWhiteSpace(contact.Name) Then Throw New ArgumentException("The contact has no name.")
            If contact.AllowLogin Then
                If String.IsNullOrWhiteSpace(contact.LoginName) Then Throw New ArgumentException($"The contact {contact.Name} may log in but has no login name.")
                If FindContact(Function(c) c.Reference <> contact.Reference AndAlso Not c.IsDeleted AndAlso String.Equals(c.LoginName, contact.LoginName, StringComparison.OrdinalIgnoreCase)) IsNot Nothing Then
                    Throw New ArgumentException($"Another contact already has the login name {contact.LoginName}.")
                End If
            End If
            Return Task.CompletedTask
        End Function

        Public Async Function WriteContactAsync(contact As Contact, params As WriteParams) As Task(Of BooleanResult)
            If contact Is Nothing Then Return New BooleanResult(False, "No contact was supplied.")
            contact.LastModifiedUtc = Date.UtcNow
            Return New BooleanResult(Await WriteContactAsync(contact, If(params?.SilentMode, True)))
        End Function

        Public Function TombstoneContactAsync(contactReference As Integer, params As TombstoneParams) As Task(Of BooleanResult)
            Dim contact = FindContact(Function(c) c.Reference = contactReference)
            If contact Is Nothing Then Return Task.FromResult(New BooleanResult(False, $"No contact has reference {contactReference}."))
            contact.IsDeleted = True
            contact.AllowLogin = False
            contact.LastModifiedUtc = Date.UtcNow
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function DeleteContactAsync(contactReference As Integer) As Task(Of BooleanResult)
            SyncLock _Contacts
                Return Task.FromResult(New BooleanResult(_Contacts.RemoveAll(Function(c) c.Reference = contactReference) > 0))
            End SyncLock
        End Function

        Public Function ReadFilteredContactsAsync(params As FilterContactsParams, silentMode As Boolean) As Task(Of List(Of FilteredContact))
            Dim text = If(params?.SearchText, "")
            SyncLock _Contacts
                Return Task.FromResult(_Contacts.Where(Function(c) (params Is Nothing OrElse params.IncludeDeleted OrElse Not c.IsDeleted) AndAlso
                                                           (params Is Nothing OrElse Not params.OnlyShowUsers OrElse c.AllowLogin) AndAlso
                                                           (text = "" OrElse c.Name.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 OrElse c.LoginName.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0)).
                    Select(Function(c) New FilteredContact With {.Reference = c.Reference, .GUID = c.GUID, .Name = c.Name, .LoginName = c.LoginName, .AllowLogin = c.AllowLogin, .IsDeleted = c.IsDeleted}).ToList())
            End SyncLock
        End Function

        Public Function ReadContactsWithStreamUrlAsync() As Task(Of ObjectResult(Of List(Of ContactUrlStreamInfo)))
            SyncLock _Contacts
                Return Task.FromResult(New ObjectResult(Of List(Of ContactUrlStreamInfo))(_Contacts.Where(Function(c) Not c.IsDeleted AndAlso c.StreamUrl > "").
                    Select(Function(c) New ContactUrlStreamInfo With {.ContactReference = c.Reference, .Name = c.Name, .StreamUrl = c.StreamUrl}).ToList()))
            End SyncLock
        End Function

        Public Function ReadElementsModifiedSinceAsync(elementType As DirectoryElementTypeEnum, modifiedSinceUtc As Date?) As Task(Of ObjectResult(Of List(Of DirectoryElementModifiedSinceResult)))
            Dim since = modifiedSinceUtc.GetValueOrDefault(Date.MinValue)
            Dim result As List(Of DirectoryElementModifiedSinceResult)
            Select Case elementType
                Case DirectoryElementTypeEnum.SecurityGroups
                    SyncLock _SecurityGroups
                        result = _SecurityGroups.Where(Function(g) g.LastModifiedUtc > since).Select(Function(g) New DirectoryElementModifiedSinceResult With {.Reference = g.Reference, .LastModifiedUtc = g.LastModifiedUtc}).ToList()
                    End SyncLock
                Case DirectoryElementTypeEnum.ContactCategories
                    result = New List(Of DirectoryElementModifiedSinceResult)
                    AddContactCategoriesModifiedSince(since, result)
                Case Else
                    SyncLock _Contacts
                        result = _Contacts.Where(Function(c) c.LastModifiedUtc > since).Select(Function(c) New DirectoryElementModifiedSinceResult With {.Reference = c.Reference, .LastModifiedUtc = c.LastModifiedUtc, .IsDeleted = c.IsDeleted}).ToList()
                    End SyncLock
            End Select
            Return Task.FromResult(New ObjectResult(Of List(Of DirectoryElementModifiedSinceResult))(result))
        End Function

#Region "Security groups"

        Public Function ReadSecurityGroupsAsync(silentMode As Boolean) As Task(Of List(Of SecurityGroup))
            SyncLock _SecurityGroups
                Return Task.FromResult(_SecurityGroups.ToList())
            End SyncLock
        End Function

        Public Function WriteSecurityGroupsAsync(groups As List(Of SecurityGroup)) As Task(Of BooleanResult)
            SyncLock _SecurityGroups
                _SecurityGroups.Clear()
                If groups IsNot Nothing Then _SecurityGroups.AddRange(groups)
                For Each g In _SecurityGroups
                    g.LastModifiedUtc = Date.UtcNow
                Next
            End SyncLock
            _SecurityGroupsModifiedUtc = Date.UtcNow
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Function ReadSecurityGroupsLastModifiedDate() As Date
            Return _SecurityGroupsModifiedUtc
        End Function

        Public Sub WriteSecurityGroupsLastModifiedDate(value As Date)
            _SecurityGroupsModifiedUtc = value
        End Sub

#End Region

#Region "Permissions"

        ''' <summary>The permissions the groups written here grant, by name.</summary>
        Public Function ReadApplicationPermissionInfosAsync(silentMode As Boolean) As Task(Of List(Of ApplicationPermissionInfo))
            SyncLock _SecurityGroups
                Return Task.FromResult(_SecurityGroups.SelectMany(Function(g) g.Permissions.Items).Distinct(StringComparer.OrdinalIgnoreCase).
                    Select(Function(n) New ApplicationPermissionInfo With {.PermissionName = n}).ToList())
            End SyncLock
        End Function

        Public Function ReadSecurityGroupPermissionsAsync(securityGroupReference As Integer, silentMode As Boolean) As Task(Of PermissionsList)
            SyncLock _SecurityGroups
                Return Task.FromResult(_SecurityGroups.FirstOrDefault(Function(g) g.Reference = securityGroupReference)?.Permissions)
            End SyncLock
        End Function

        Public Function WriteSecurityGroupPermissionsAsync(securityGroupReference As Integer, permissions As PermissionsList, silentMode As Boolean) As Task
            SyncLock _SecurityGroups
                Dim group = _SecurityGroups.FirstOrDefault(Function(g) g.Reference = securityGroupReference)
                If group Is Nothing Then Throw New KeyNotFoundException($"No security group has reference {securityGroupReference}.")
                group.Permissions = If(permissions, New PermissionsList)
                group.LastModifiedUtc = Date.UtcNow
            End SyncLock
            Return Task.CompletedTask
        End Function

        ''' <summary>Gives the contact the permissions of its security group.</summary>
        Public Function ReadPermissionsForContactAsync(contact As Contact, silentMode As Boolean) As Task
            WithGroupPermissions(contact)
            Return Task.CompletedTask
        End Function

#End Region

#Region "User security tokens and parameters"

        Public Function ReadUserSecurityTokensAsync(userGuid As Guid) As Task(Of ObjectResult(Of List(Of UserSecurityToken)))
            SyncLock _Tokens
                Return Task.FromResult(New ObjectResult(Of List(Of UserSecurityToken))(_Tokens.Where(Function(t) t.UserGuid = userGuid).Select(Function(t) CloneObject.CloneEx(t)).ToList()))
            End SyncLock
        End Function

        Public Function ReadUserSecurityTokenAsync(token As String) As Task(Of ObjectResult(Of UserSecurityToken))
            SyncLock _Tokens
                Dim found = _Tokens.FirstOrDefault(Function(t) t.Token = token)
                If found Is Nothing Then Return Task.FromResult(New ObjectResult(Of UserSecurityToken)(Nothing, "The token was not found."))
                Return Task.FromResult(New ObjectResult(Of UserSecurityToken)(found))
            End SyncLock
        End Function

        ''' <summary>Issues a new random token to the user.</summary>
        Public Function IssueUserSecurityTokenAsync(params As IssueUserSecurityTokenParams) As Task(Of ObjectResult(Of UserSecurityToken))
            If params Is Nothing Then Return Task.FromResult(New ObjectResult(Of UserSecurityToken)(Nothing, "No token parameters were supplied."))
            Dim bytes(31) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(bytes)
            End Using
            Dim token As New UserSecurityToken With {.Token = String.Concat(bytes.Select(Function(b) b.ToString("x2"))), .UserGuid = params.UserGuid, .Description = params.Description,
                                                     .IssuedByLoginName = params.IssuedByLoginName, .IssuedUtc = Date.UtcNow, .ExpiresUtc = If(params.ExpiresUtc, Date.MaxValue)}
            SyncLock _Tokens
                _Tokens.Add(token)
            End SyncLock
            Return Task.FromResult(New ObjectResult(Of UserSecurityToken)(CloneObject.CloneEx(token)))
        End Function

        Public Function DeleteUserSecurityTokenAsync(params As DeleteTokenParams) As Task(Of BooleanResult)
            SyncLock _Tokens
                Return Task.FromResult(New BooleanResult(_Tokens.RemoveAll(Function(t) t.Token = params?.Token) > 0))
            End SyncLock
        End Function

        Public Function RevokeUserSecurityTokenAsync(params As RevokeTokenParams) As Task(Of BooleanResult)
            SyncLock _Tokens
                Dim found = _Tokens.FirstOrDefault(Function(t) t.Token = params?.Token)
                If found Is Nothing Then Return Task.FromResult(New BooleanResult(False, "The token was not found."))
                found.IsRevoked = True
                found.RevokedByLoginName = params.RevokedByLoginName
            End SyncLock
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Sets the contact's password fields to the parameters (as ReadUserParameters gives them), so the password they hold is the one it signs in with.</summary>
        Public Function WriteUserParameters(params As UserParameters, silentMode As Boolean) As Task(Of BooleanResult)
            If params Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No parameters were supplied."))
            Dim contact = FindContact(Function(c) c.Reference = params.Reference)
            If contact Is Nothing Then Return Task.FromResult(New BooleanResult(False, $"No contact has reference {params.Reference}."))
            contact.PasswordMd5 = params.MetaChecksum1
            contact.BrPassword = params.MetaChecksum2
            contact.LastModifiedUtc = Date.UtcNow
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Sets (or, with Nothing, clears) the user's one-time-code key.</summary>
#End Region

#Region "History and settings"

        Public Function ReadEventsAsync(params As EventsSearchParams, silentMode As Boolean) As Task(Of List(Of EventItem))
            SyncLock Events
                Return Task.FromResult(Events.Where(Function(e) params Is Nothing OrElse (
                    (params.ApplicationArea Is Nothing OrElse e.ApplicationAreaId = params.ApplicationArea.Key) AndAlso
                    (params.LogEvent Is Nothing OrElse e.EventId = params.LogEvent.Key) AndAlso
                    (Not params.StartDate.HasValue OrElse e.EventDateUtc >= params.StartDate.Value) AndAlso
                    (Not params.EndDate.HasValue OrElse e.EventDateUtc <= params.EndDate.Value) AndAlso
                    (params.Contact Is Nothing OrElse e.ContactReference = params.Contact.Key) AndAlso
                    (params.Computer Is Nothing OrElse String.Equals(e.ComputerName, params.Computer.Value, StringComparison.OrdinalIgnoreCase)) AndAlso
                    (String.IsNullOrEmpty(params.StationName) OrElse String.Equals(e.StationName, params.StationName, StringComparison.OrdinalIgnoreCase)) AndAlso
                    (String.IsNullOrEmpty(params.Notes) OrElse If(e.Notes, "").IndexOf(params.Notes, StringComparison.OrdinalIgnoreCase) >= 0) AndAlso
                    (Not params.AffectedHourUtc.HasValue OrElse e.AffectedHourUtc = params.AffectedHourUtc) AndAlso
                    (String.IsNullOrEmpty(params.ItemReference) OrElse e.ItemReference = params.ItemReference) AndAlso
                    (Not params.SuccessType.HasValue OrElse e.Status = params.SuccessType.Value))).ToList())
            End SyncLock
        End Function

        ''' <summary>The application areas the stored events belong to, by id (no area names are stored here: each name is empty).</summary>
        Public Function ReadRegisteredApplicationAreasAsync(silentMode As Boolean) As Task(Of List(Of KeyValuePair(Of Integer, String)))
            SyncLock Events
                Return Task.FromResult(Events.Select(Function(e) e.ApplicationAreaId).Distinct().OrderBy(Function(a) a).Select(Function(a) New KeyValuePair(Of Integer, String)(a, "")).ToList())
            End SyncLock
        End Function

        ''' <summary>The events of the application area that the stored events are, by id, each named by the description of the latest.</summary>
        Public Function ReadRegisteredEventsAsync(applicationAreaId As Integer, silentMode As Boolean) As Task(Of List(Of KeyValuePair(Of Integer, String)))
            SyncLock Events
                Return Task.FromResult(Events.Where(Function(e) e.ApplicationAreaId = applicationAreaId).GroupBy(Function(e) e.EventId).OrderBy(Function(g) g.Key).
                    Select(Function(g) New KeyValuePair(Of Integer, String)(g.Key, g.Last().Description)).ToList())
            End SyncLock
        End Function

        ''' <summary>The computers events were logged from.</summary>
        Public Function ReadLocationNamesAsync(silentMode As Boolean) As Task(Of List(Of String))
            SyncLock Events
                Return Task.FromResult(Events.Select(Function(e) e.ComputerName).Where(Function(n) n > "").Distinct(StringComparer.OrdinalIgnoreCase).ToList())
            End SyncLock
        End Function

        ''' <summary>Copies the settings stored for the connection's directory database into <paramref name="settings"/>.</summary>
        Public Shared Sub ReadSettingsFromConnection(settings As DirectorySettingsClass, connection As SqlConnection)
            If settings Is Nothing OrElse connection Is Nothing Then Exit Sub
            Dim stored As DirectorySettingsClass = Nothing
            SyncLock _SettingsByDatabase
                If Not _SettingsByDatabase.TryGetValue(connection.Database, stored) Then Exit Sub
            End SyncLock
            For Each p In GetType(DirectorySettingsClass).GetProperties().Where(Function(x) x.CanRead AndAlso x.CanWrite)
                p.SetValue(settings, p.GetValue(stored))
            Next
        End Sub

        Public Function WriteSettings(settings As DirectorySettings) As BooleanResult
            If settings Is Nothing Then Return New BooleanResult(False, "No settings were supplied.")
            DirectorySettings = settings
            SyncLock _SettingsByDatabase
                _SettingsByDatabase(DatabaseName) = settings
            End SyncLock
            Return New BooleanResult(True)
        End Function

#End Region

    End Class

End Namespace
