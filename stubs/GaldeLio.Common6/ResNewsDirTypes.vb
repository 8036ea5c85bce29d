' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the date result
' that part 005's directory pieces answer last-modified dates with. Plain data.
Namespace GaldeLio.Common6

    Public Class DateTimeResult
        Inherits ObjectResult(Of Date)

        Public Sub New()
        End Sub

        Public Sub New(result As Date)
            MyBase.New(result)
        End Sub

        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub

    End Class

End Namespace

Namespace GaldeLio.Common6

    ''' <summary>The non-generic companion of ObjectResult(Of T), which part 005's news pieces import; nothing is called on it.</summary>
    Public NotInheritable Class ObjectResult
        Private Sub New()
        End Sub
    End Class

End Namespace
