' Stand-in for the maker's GaldeLio.Directory6 library (directory database client, not served by
' any registry): the event log that part 009 (the news library) adds events to. In-memory stand-in.
Namespace GaldeLio.Directory6

    Partial Public Class DirectoryDatabase
    End Class

    Partial Public Class EventItem
    End Class

    ''' <summary>A person in the directory (a Myriad user is one).</summary>
    Partial Public Class Contact
        Public Property LoginName As String = ""
    End Class

End Namespace
