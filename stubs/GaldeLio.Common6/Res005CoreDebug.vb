' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log calls
' in the further forms part 005's start path and hub core make them (an error report with a sender
' and a silent flag, Reason/Methods, method-exit and flow-description scopes).
' They write plain debug lines, as the rest of the stand-in does.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6.DebugModeCalls

    ''' <summary>Writes a method's exit (and its result text) when the scope is disposed.</summary>
    Public Class DebugExitMethod
        Implements IDisposable

        Private ReadOnly _Text As String

        Public Sub New(mode As DebugMode, Optional message As String = "", <CallerMemberName> Optional method As String = "")
            _Text = $"{mode}: < {method} {message}"
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Debug.WriteLine(_Text)
        End Sub
    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug

        Public Function ReportError(sender As Object, message As String, ex As Exception, silent As Boolean) As String
            Debug.WriteLine($"Error: {message}: {ex?.Message}")
            Return message
        End Function

        Public Sub DebugAppend(mode As DebugMode, message As String)
            Debug.WriteLine($"{mode}: {message}")
        End Sub

        Public Function GetCurrentMethod(<CallerMemberName> Optional method As String = "") As String
            Return method
        End Function

        ''' <summary>Writes the method's entry now and its exit when the scope is disposed.</summary>
        Public Function EnterExitDebugging(<CallerMemberName> Optional method As String = "") As IDisposable
            Return New MethodReporter(method)
        End Function

    End Module

    Partial Public Class DebugLogger

        ''' <summary>The indent of the log's lines (read through the log as BRDebug.DebugIndent.None).</summary>
        Public Property DebugIndent As DebugIndent

        Public Function ReportError(sender As Object, message As String, ex As Exception, silent As Boolean, showDetails As Boolean) As String
            Debug.WriteLine($"Error: {message}: {ex?.Message}")
            Return message
        End Function

        Public Function ReportError(sender As Object, message As String, ex As Exception) As String
            Debug.WriteLine($"Error: {message}: {ex?.Message}")
            Return message
        End Function

        Public Sub ExitMethod()
            Debug.WriteLine("<")
        End Sub

    End Class


End Namespace

Namespace GaldeLio.Common6.DebugModeCalls

    ''' <summary>Writes a described step of a method's flow (format and arguments) when the scope is disposed.</summary>
    Public Class DebugFlowDescription
        Implements IDisposable

        Private ReadOnly _Text As String

        Public Sub New(mode As DebugMode, format As String, ParamArray args() As Object)
            _Text = $"{mode}: " & String.Format(If(format, ""), args)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Debug.WriteLine(_Text)
        End Sub
    End Class

End Namespace
