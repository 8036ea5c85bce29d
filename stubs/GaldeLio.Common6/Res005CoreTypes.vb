' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the number result
' and the header-with-reference pair that part 005's hub core answers with. Plain data.
Namespace GaldeLio.Common6

    Public Class DoubleResult
        Inherits ResultBase

        Public Sub New()
        End Sub

        Public Sub New(result As Double)
            Me.Result = result
            Success = True
        End Sub

        Public Sub New(result As Double, ex As Exception)
            Me.Result = result
            SetError(Nothing, ex)
        End Sub

        Public Property Result As Double
    End Class

    Public Class GuidResult
        Inherits ResultBase

        Public Sub New()
        End Sub

        Public Sub New(result As Guid, errorMessage As String)
            Me.Result = result
            Success = String.IsNullOrEmpty(errorMessage)
            Me.ErrorMessage = If(errorMessage, "")
        End Sub

        Public Sub New(ex As Exception)
            SetError(Nothing, ex)
        End Sub

        Public Property Result As Guid
    End Class

    ''' <summary>A caption and the reference it stands for.</summary>
    Public Class HeaderWithReference
        Public Property Header As String = ""
        Public Property Reference As Integer
    End Class

End Namespace
