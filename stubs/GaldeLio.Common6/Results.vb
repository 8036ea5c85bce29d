' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the result
' wrappers that the parts' methods return (success flag, value, error message and exception).
Namespace GaldeLio.Common6

    ''' <summary>What every result carries: success, an error message and the exception, if any.</summary>
    Partial Public MustInherit Class ResultBase

        Public Property Success As Boolean
        Public Property ErrorMessage As String = ""
        Public Property Exception As Exception

        Public ReadOnly Property Failed As Boolean
            Get
                Return Not Success
            End Get
        End Property

        Protected Sub SetError(message As String, ex As Exception)
            Success = False
            Exception = ex
            If Not String.IsNullOrEmpty(message) Then
                ErrorMessage = message
            ElseIf ex IsNot Nothing Then
                ErrorMessage = ex.Message
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return If(Success, "Success", "Failed: " & ErrorMessage)
        End Function

    End Class

    Partial Public Class BooleanResult
        Inherits ResultBase

        Public Sub New()
        End Sub

        Public Sub New(result As Boolean)
            Me.Result = result
            Success = result
        End Sub

        Public Sub New(ex As Exception)
            SetError(Nothing, ex)
        End Sub

        Public Sub New(result As Boolean, ex As Exception)
            Me.Result = result
            If result Then Success = True Else SetError(Nothing, ex)
        End Sub

        Public Sub New(result As Boolean, errorMessage As String, Optional ex As Exception = Nothing)
            Me.Result = result
            If result Then Success = True Else SetError(errorMessage, ex)
        End Sub

        Public Property Result As Boolean

        Public Shared Widening Operator CType(value As BooleanResult) As Boolean
            Return value IsNot Nothing AndAlso value.Success
        End Operator

    End Class

    Partial Public Class ObjectResult(Of T)
        Inherits ResultBase

        Public Sub New()
        End Sub

        Public Sub New(value As T)
            Me.Result = value
            Success = True
        End Sub

        Public Sub New(ex As Exception)
            SetError(Nothing, ex)
        End Sub

        Public Sub New(result As T, failMessage As String, Optional ex As Exception = Nothing)
            Me.Result = result
            SetError(failMessage, ex)
        End Sub

        Public Sub New(result As T, ex As Exception)
            Me.Result = result
            SetError(Nothing, ex)
        End Sub

        Public Property Result As T

    End Class

    Public Class IntegerResult
        Inherits ObjectResult(Of Integer)

        Public Sub New()
        End Sub

        Public Sub New(result As Integer)
            MyBase.New(result)
        End Sub

        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub

        Public Sub New(errorMessage As String, ex As Exception)
            MyBase.New(0, errorMessage, ex)
        End Sub

        Public Sub New(result As Integer, failMessage As String, Optional ex As Exception = Nothing)
            MyBase.New(result, failMessage, ex)
        End Sub

    End Class

    Public Class StringResult
        Inherits ObjectResult(Of String)

        Public Sub New()
        End Sub

        Public Sub New(result As String)
            MyBase.New(result)
        End Sub

        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub

        Public Sub New(result As String, ex As Exception)
            MyBase.New(result, ex)
        End Sub

        Public Sub New(success As Boolean, errorMessage As String, Optional ex As Exception = Nothing)
            MyBase.New(CStr(Nothing), errorMessage, ex)
        End Sub

    End Class

End Namespace
