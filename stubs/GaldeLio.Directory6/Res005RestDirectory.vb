' Stand-in for the maker's GaldeLio.Directory6 library (not served by any registry): the contact that
' stands for the system's own caller (a request to part 005's Web API signed in by its API key), which
' the controllers' permission checks pass over. Plain data.
Namespace GaldeLio.Directory6

    Partial Public Class Contact
        ''' <summary>The system's own account.</summary>
        Public Property IsSystemAccount As Boolean
    End Class

End Namespace
