' Stand-in for the maker's GaldeLio.Directory6 library (not served by any registry): a directory
' contact's display name and permissions, as part 003 (the now-playing outputs daemon) reads them
' for a show's presenters. Plain data.
Namespace GaldeLio.Directory6

    Partial Public Class Contact
        Public Property Name As String = ""
        Public Property PermissionsCollection As PermissionsList
        Public Property DirectoryPermissions As DirectoryPermissions
    End Class

End Namespace

Namespace GaldeLio.Directory6

    Partial Public Class DirectoryDatabase
        ''' <summary>A contact by reference, with its group's permissions (Nothing when none was written with it).</summary>
        Public Function ReadContactAsync(reference As Integer, Optional useCache As Boolean = True) As Task(Of Contact)
            Return Task.FromResult(WithGroupPermissions(FindContact(Function(c) c.Reference = reference)))
        End Function
    End Class

End Namespace
