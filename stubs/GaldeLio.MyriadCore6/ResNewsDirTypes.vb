' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the contact
' search a remote client sends part 005's hub. Plain data.
Namespace GaldeLio.MyriadCore6.Connections.RES

    Partial Public Interface IConnectionBase

        ''' <summary>What a client's contact search asks for.</summary>
        Class ReadContactsParams
            Public Property SearchText As String = ""
            Public Property OnlyShowUsers As Boolean
            Public Property IncludeDeleted As Boolean
            Public Property SelectedCategoryReference As Integer
        End Class

    End Interface

End Namespace
