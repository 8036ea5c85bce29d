' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' Myriad database client, user, shared settings and event-args types that part 009 (the news
' library) is handed by its callers. The database client is a plain in-memory stand-in.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadUser
    End Class

    Partial Public Class MyriadDatabase
    End Class

    Partial Public Class MyriadMedia
    End Class

    Partial Public Class RemoteAttachment
    End Class

    Partial Public Class SharedSettings

        Partial Public Class FileLocationsClass
        End Class

    End Class

    Public Class UnitaryEventArgs(Of T)
        Inherits EventArgs
    End Class

End Namespace
