' Stand-in for the maker's GaldeLio.Directory6 library (directory database client, not served by
' any registry): the event log that part 009 (the news library) adds events to. In-memory stand-in.
Namespace GaldeLio.Directory6

    Partial Public Class DirectoryDatabase
    End Class

    Partial Public Class EventItem
    End Class

End Namespace
