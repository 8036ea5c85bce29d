' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' smart-info item (background facts about a media item) that part 009's INewsSr6 names.
Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo

    Partial Public Class SmartInfoItem
        Public Property MediaId As Integer
        Public Property Title As String = ""
        Public Property Text As String = ""
    End Class

End Namespace
