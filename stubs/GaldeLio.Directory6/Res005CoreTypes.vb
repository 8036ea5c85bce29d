' Stand-in for the maker's GaldeLio.Directory6 library (not served by any registry): a user's
' directory permissions, as part 005's hub core reads them. Plain data.
Namespace GaldeLio.Directory6

    ''' <summary>What a user may do in the directory.</summary>
    Public Class DirectoryPermissions
    End Class

End Namespace
