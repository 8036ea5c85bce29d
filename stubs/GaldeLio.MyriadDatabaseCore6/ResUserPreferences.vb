' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): a
' user's preferences as the remote edit server (part 005) loads them at login, and the users folder
' they live in. Nothing is stored: loading gives the defaults, kept under the user's own folder.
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
        ''' <summary>Nothing to fill: the stand-in database holds no permission records.</summary>
        ''' <summary>The user's playout permissions; the directory stand-in holds no role grants, so a new user gets the defaults.</summary>
        Public Sub FillMyriadPermissions()
            If MyriadPermissions Is Nothing Then MyriadPermissions = New MyriadPermissions
        End Sub
    End Class

End Namespace
