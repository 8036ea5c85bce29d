' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' command help entries part 005's hub lists (command, example, language string). Plain data.
Namespace GaldeLio.MyriadPlayoutCore6.Commands

    Public Class CommandDetailsStructure
        Public Property Command As String = ""
    End Class

    Public Class CommandExampleStructure
        Public Property Command As String = ""
        Public Property Example As String = ""
    End Class

    Public Class CommandLanguageStructure
        Public Property Key As String = ""
        Public Property Text As String = ""
    End Class

End Namespace
