' Stand-in for the maker's GaldeLio.Directory6 library (directory and security database client,
' not served by any registry): what part 006 (the settings program) does with the directory: open
' or create it, set its settings, find or write the Administrator contact and change its password.
' No directory server runs here: contacts, groups and settings written are kept in memory by the
' open directory and read back; what nothing wrote reads as empty (no contact), and the groups are the
' Administrators group a new directory has, with every permission, until others are written.
Imports System.Security.Cryptography
Imports System.Text

Namespace GaldeLio.Directory6

    Partial Public Class Contact
        Public Property Reference As Integer
        Public Property AllowLogin As Boolean
        Public Property SecurityGroup As Integer
        Public Property PasswordMd5 As String = ""
    End Class

    ''' <summary>A security group of the directory.</summary>
    Public Class SecurityGroup
        Public Property Reference As Integer
        Public Property Name As String = ""
    End Class

    ''' <summary>Directory-wide settings.</summary>
    Partial Public Class DirectorySettingsClass
        Public Property AllowBlankPasswords As Boolean
        Public Property AllowLoginViaEmailAddress As Boolean
        Public Property PrimaryEmailAddressesMustBeUnique As Boolean
        Public Property CompanyName As String = ""
        Public Property StoreReplicationInformation As Boolean
    End Class

    Partial Public Class DirectoryContact

        Public Property LoginName As String = ""

        ''' <summary>Copies this user's reference and login name into <paramref name="target"/>.</summary>
        Public Sub CloneInto(target As Contact)
            If target Is Nothing Then Exit Sub
            target.Reference = Reference
            target.LoginName = LoginName
        End Sub

    End Class

    Partial Public Class DirectoryDatabase

        Public Enum AutoCreateEnum
            DoNotCreate = 0
            Create = 1
            CreateDefaultDirectory = 2
        End Enum

        Private ReadOnly _Contacts As New List(Of Contact)
        Private ReadOnly _SecurityGroups As New List(Of SecurityGroup) From {
            New SecurityGroup With {.Reference = 1, .Name = "Administrators", .Permissions = New PermissionsList With {.GrantsAll = True}}}

        Public Property DirectorySettings As New DirectorySettingsClass

        Public Function OpenDatabaseAsync(databaseName As String, autoCreate As AutoCreateEnum, silentMode As Boolean) As Task(Of Boolean)
            If Not String.IsNullOrEmpty(databaseName) Then Me.DatabaseName = databaseName
            _IsOpen = True
            Return Task.FromResult(True)
        End Function

        Public Sub WriteSettings(settings As DirectorySettingsClass)
            DirectorySettings = settings
        End Sub

        Public Function ReadContactByLoginNameAsync(loginName As String, silentMode As Boolean) As Task(Of Contact)
            Return Task.FromResult(WithGroupPermissions(FindContact(Function(c) String.Equals(c.LoginName, loginName, StringComparison.OrdinalIgnoreCase))))
        End Function

        ''' <summary>The groups whose names begin with the name, case ignored ("Admin" and "Administrators" both find the Administrators group).</summary>
        Public Function ReadSecurityGroupsByNameAsync(name As String, silentMode As Boolean) As Task(Of List(Of SecurityGroup))
            SyncLock _SecurityGroups
                Return Task.FromResult(_SecurityGroups.Where(Function(g) g.Name.StartsWith(If(name, ""), StringComparison.OrdinalIgnoreCase)).ToList())
            End SyncLock
        End Function

        ''' <summary>Adds or replaces the contact; a new one gets the next reference.</summary>
        Public Function WriteContactAsync(contact As Contact, silentMode As Boolean) As Task(Of Boolean)
            If contact Is Nothing Then Return Task.FromResult(False)
            SyncLock _Contacts
                If contact.Reference = 0 Then contact.Reference = If(_Contacts.Any, _Contacts.Max(Function(c) c.Reference), 0) + 1
                _Contacts.RemoveAll(Function(c) c.Reference = contact.Reference)
                _Contacts.Add(contact)
            End SyncLock
            Return Task.FromResult(True)
        End Function

        ''' <summary>Sets the contact's password hash; False when no contact has that reference.</summary>
        Public Function ChangeUserPasswordAsync(contactReference As Integer, newPassword As String, logEvent As Boolean, silentMode As Boolean) As Task(Of Boolean)
            SyncLock _Contacts
                Dim contact = _Contacts.FirstOrDefault(Function(c) c.Reference = contactReference)
                If contact Is Nothing Then Return Task.FromResult(False)
                contact.PasswordMd5 = If(String.IsNullOrEmpty(newPassword), "", DirectoryShared.CreateMd5Hash(newPassword))
            End SyncLock
            Return Task.FromResult(True)
        End Function

        Public Function LogoutAsync() As Task
            _CurrentUser = Nothing
            Return Task.CompletedTask
        End Function

    End Class

    Partial Public Class DirectoryShared

        ''' <summary>The MD5 hash of the text (UTF-8) as lower-case hex.</summary>
        Public Shared Function CreateMd5Hash(text As String) As String
            Using md5 As MD5 = MD5.Create()
                Return String.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(If(text, ""))).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

    End Class

End Namespace
