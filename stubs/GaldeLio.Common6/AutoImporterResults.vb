' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the result
' members that part 004 (the auto-importer) reads: the failure text and the shared true/false results.
Namespace GaldeLio.Common6

    Partial Public MustInherit Class ResultBase

        ''' <summary>The failure text; the same text as ErrorMessage.</summary>
        Public Property FailMessage As String
            Get
                Return ErrorMessage
            End Get
            Set(value As String)
                ErrorMessage = If(value, "")
            End Set
        End Property

        ''' <summary>The failure text, else the exception's message, else "".</summary>
        Public Function FailOrExceptionMessage() As String
            If Not String.IsNullOrEmpty(ErrorMessage) Then Return ErrorMessage
            Return If(Exception?.Message, "")
        End Function

    End Class

    Partial Public Class BooleanResult

        ''' <summary>A new successful result each time, so that no caller can change another's.</summary>
        Public Shared ReadOnly Property TrueResult As BooleanResult
            Get
                Return New BooleanResult(True)
            End Get
        End Property

        ''' <summary>A new failed result (with no message) each time.</summary>
        Public Shared ReadOnly Property FalseResult As BooleanResult
            Get
                Return New BooleanResult(False)
            End Get
        End Property

    End Class

End Namespace
