' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the result
' wrappers that the parts' methods return (success flag, value, error message and exception). A result
' reads as the code fills it: given its value (a BooleanResult: True) it succeeds, until a failure text
' or an exception is set.
Namespace GaldeLio.Common6

    ''' <summary>What every result carries: success, an error message and the exception, if any.</summary>
    Partial Public MustInherit Class ResultBase

        Private _Success As Boolean

        ''' <summary>True once set or once a value is given, while no failure text or exception is set.</summary>
        Public Property Success As Boolean
            Get
                Return _Success AndAlso String.IsNullOrEmpty(ErrorMessage) AndAlso Exception Is Nothing
            End Get
            Set(value As Boolean)
                _Success = value
            End Set
        End Property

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
        End Sub

        Public Sub New(ex As Exception)
            SetError(Nothing, ex)
        End Sub

        Public Sub New(result As Boolean, ex As Exception)
            Me.Result = result
            If Not result Then SetError(Nothing, ex)
        End Sub

        Public Sub New(result As Boolean, errorMessage As String, Optional ex As Exception = Nothing)
            Me.Result = result
            If Not result Then SetError(errorMessage, ex)
        End Sub

        Private _Result As Boolean

        ''' <summary>The value; its success follows it.</summary>
        Public Property Result As Boolean
            Get
                Return _Result
            End Get
            Set(value As Boolean)
                _Result = value
                Success = value
            End Set
        End Property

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

        Private _Result As T

        ''' <summary>The value; given, the result succeeds.</summary>
        Public Property Result As T
            Get
                Return _Result
            End Get
            Set(value As T)
                _Result = value
                Success = True
            End Set
        End Property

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
