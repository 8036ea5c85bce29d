' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the result, text,
' date and progress helpers part 005's log and schedule pieces of the remote edit hub call. They do
' their plain work for real.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    Partial Public Class ObjectResult(Of T)

        ''' <summary>A failed result with the failure text, given by that name (its value as the caller has it).</summary>
        Public Sub New(result As Object, customErrorMessage As String)
            Me.Result = CType(result, T)
            SetError(customErrorMessage, Nothing)
        End Sub

        ''' <summary>Success and error of another result, with no value.</summary>
        Public Sub New(other As ResultBase, ParamArray details As Object())
            If other Is Nothing Then
                SetError("No result", Nothing)
            Else
                Success = other.Success
                ErrorMessage = other.ErrorMessage
                Exception = other.Exception
            End If
        End Sub

        ''' <summary>
        ''' A result with no value (a number given stands for none; a flag given is the success), failed with the
        ''' exception when there is one. One Object parameter, so that a value of the result's own type (Nothing
        ''' included) takes the constructor above with the value.
        ''' </summary>
        Public Sub New(noValue As Object, ex As Exception, ParamArray details As Object())
            Success = (TypeOf noValue IsNot Boolean OrElse CBool(noValue)) AndAlso ex Is Nothing
            Exception = ex
        End Sub

    End Class

    Public Module ResLogTextExtensions

        ''' <summary>The text with the arguments formatted into it.</summary>
        <Extension>
        Public Function FormatString(format As String, ParamArray args() As Object) As String
            Return String.Format(CultureInfo.CurrentCulture, format, args)
        End Function



    End Module

    Partial Public Class ProgressClass

        ''' <summary>Raised when the current action's caption changes.</summary>
        Public Event CurrentActionCaptionChangedEvent(sender As Object, caption As String)
        ''' <summary>Raised when an action is added.</summary>
        Public Event ActionAdded(sender As Object, action As ProgressItem)

    End Class

    Partial Public Class BooleanResult

        ''' <summary>A result with the success, its exception and its failure text, given by name.</summary>
        Public Sub New(success As Boolean, Optional exceptionObject As Exception = Nothing, Optional customErrorMessage As String = Nothing, Optional details As Object = Nothing)
            Me.Success = success
            Result = success
            Exception = exceptionObject
            If Not String.IsNullOrEmpty(customErrorMessage) Then
                ErrorMessage = customErrorMessage
            ElseIf exceptionObject IsNot Nothing Then
                ErrorMessage = exceptionObject.Message
            End If
        End Sub

    End Class

    Partial Public Module ___BRDebug

        ''' <summary>Writes the error; the message is handed back.</summary>
        Public Function ReportError(msg As String, ex As Exception, Optional silentMode As Boolean = True, Optional sender As Object = Nothing) As String
            Return ReportError(msg, ex, silentMode)
        End Function

        ''' <summary>Writes the method's entry (with the message) now and its exit when the scope is disposed.</summary>
        Public Function EnterExitDebugging(message As String, method As String) As IDisposable
            Append($"{method} {message}")
            Return EnterExitDebugging(method)
        End Function

    End Module

    ''' <summary>A progress list that also tells when an action's properties change.</summary>
    Public Class ProgressClassTracker
        Inherits ProgressClass

        Public Event ProgressActionItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

    End Class

End Namespace
