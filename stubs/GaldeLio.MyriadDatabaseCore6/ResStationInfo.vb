' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): whether
' a station is a child of another, which the remote edit server (part 005) checks before reading a
' station's enabler code. Plain data.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class StationInfo
        Public Property HasParentStation As Boolean
    End Class

End Namespace
