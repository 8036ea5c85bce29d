' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): a
' user's preferences and playout permissions as the remote edit server (part 005) loads them at login,
' and the users folder they live in. Nothing is stored: loading gives the defaults, kept under the
' user's own folder; the permissions are those the user's security group grants, with a write range
' over every media id where the group grants the write ranges.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class UserPreferences

        Public Class MediaItemsPreferences
            Public Property HomeItemMediaId As Integer
        End Class

        Public Property MediaItems As New MediaItemsPreferences
        ''' <summary>The user's own folder (where the remote preferences file is kept).</summary>
        Public Property BaseDirectory As String = ""

    End Class

    ''' <summary>Loads users' preferences.</summary>
    Public Class Preferences
        ''' <summary>The defaults, with the user's folder under the users folder.</summary>
        Public Shared Function LoadUserPreferences(loginName As String, usersFolder As String, silentMode As Boolean) As UserPreferences
            Return New UserPreferences With {.BaseDirectory = IO.Path.Combine(If(usersFolder, ""), If(loginName, ""))}
        End Function
    End Class

    Partial Public Class SharedSettings
        Partial Public Class FileLocationsClass
            Public Property Users As String = ""
        End Class
    End Class

    Partial Public Class MyriadUser
        ''' <summary>The user's playout permissions: those its security group grants, as the directory gave them with the contact ("General.CanEditScheduleClocks"...); a group granting "MediaItems.WriteRanges" (the Administrators group grants every permission) may write every media id.</summary>
        Public Sub FillMyriadPermissions()
            MyriadPermissions = New MyriadPermissions
            Dim granted = If(PermissionsCollection, New GaldeLio.Directory6.PermissionsList)
            granted.ApplyTo(MyriadPermissions.General, "General.")
            granted.ApplyTo(MyriadPermissions.Log, "Log.")
            granted.ApplyTo(MyriadPermissions.News, "News.")
            granted.ApplyTo(MyriadPermissions.MediaItems, "MediaItems.")
            If granted.Grants("MediaItems.WriteRanges") Then MyriadPermissions.MediaItems.WriteRanges.Add(New MyriadPermissions.MediaItemsWriteRange With {.StartMediaId = 1, .EndMediaId = Integer.MaxValue})
        End Sub
    End Class

End Namespace
