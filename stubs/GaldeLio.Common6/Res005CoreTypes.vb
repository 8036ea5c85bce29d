' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the number result
' and the header-with-reference pair that part 005's hub core answers with. Plain data.
Imports GaldeLio.MyriadMediaEngineCore6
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


End Namespace

Namespace GaldeLio.Common6

    ''' <summary>Where an application-log line comes from, under the name part 005's hub uses.</summary>
    Public Enum LogSourceEnum
        App = AppLogItemStruct.SourceTypeEnum.App
    End Enum

    Partial Public Class IntegerResult
        Public Sub New(result As Integer, ex As Exception)
            MyBase.New(result, ex)
        End Sub
    End Class

    Partial Public Module ModGeneral
        ''' <summary>True when the date lies between the two, both included.</summary>
        Public Function IsInRange(value As Date, low As Date, high As Date) As Boolean
            Return value >= low AndAlso value <= high
        End Function
    End Module

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class IntegerResult
        Public Sub New(other As IntegerResult)
            If other Is Nothing Then Return
            Result = other.Result
            Success = other.Success
            ErrorMessage = other.ErrorMessage
            Exception = other.Exception
        End Sub
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class StringResult
        ''' <summary>Another result's failure (its error) as a text result.</summary>
        Public Sub New(other As ResultBase)
            If other Is Nothing Then Return
            Success = other.Success
            ErrorMessage = other.ErrorMessage
            Exception = other.Exception
        End Sub
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class BooleanResult
        ''' <summary>A copy of another Boolean result (its value, success and error).</summary>
        Public Sub New(other As BooleanResult)
            If other Is Nothing Then
                SetError("No result", Nothing)
                Return
            End If
            Result = other.Result
            Success = other.Success
            ErrorMessage = other.ErrorMessage
            Exception = other.Exception
        End Sub
    End Class

End Namespace

Namespace GaldeLio.Common6

    Public Class DateTimeResult
        Inherits ObjectResult(Of Date)

        Public Sub New(result As Date)
            MyBase.New(result)
        End Sub

        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ModGeneral

        ''' <summary>The date and time in the long format of the current culture.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function ToLongDateTimeString(value As Date) As String
            Return value.ToLongDateString() & " " & value.ToLongTimeString()
        End Function

        ''' <summary>True when the two times fall in the same hour of the same day.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function IsSameHour(first As Date, second As Date) As Boolean
            Return first.Date = second.Date AndAlso first.Hour = second.Hour
        End Function

    End Module

End Namespace
