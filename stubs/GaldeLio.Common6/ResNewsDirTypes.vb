' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the non-generic
' ObjectResult that part 005's news pieces import.
Namespace GaldeLio.Common6

    ''' <summary>The non-generic companion of ObjectResult(Of T), which part 005's news pieces import; nothing is called on it.</summary>
    Public NotInheritable Class ObjectResult
        Private Sub New()
        End Sub
    End Class

End Namespace
