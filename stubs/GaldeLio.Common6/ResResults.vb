' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): a result carrying
' an enum value, as the remote edit hub (part 005) returns one. Plain data.
Namespace GaldeLio.Common6

    Public Class EnumResult(Of T As Structure)
        Inherits ObjectResult(Of T)

        Public Sub New()
        End Sub

        Public Sub New(result As T)
            MyBase.New(result)
        End Sub

        Public Sub New(result As T, errorMessage As String)
            MyBase.New(result, errorMessage)
        End Sub

        Public Sub New(result As T, ex As Exception)
            MyBase.New(result, ex)
        End Sub

    End Class

End Namespace
