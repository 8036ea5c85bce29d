' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log calls
' under the many names part 005's media pieces use (the hidden names are kept as the stand-in's own
' names). They write plain debug lines and nothing more.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    ''' <summary>A debug log object the pieces call through a name (_DEBUG, _BRDebug).</summary>
    Public Class MediaDebugLog
        Public Sub EnterMethod(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"> {method} {message}")
        End Sub

        Public Sub ExitMethod(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< {method} {message}")
        End Sub

        Public Function ReportError(sender As Object, message As String, ex As Exception) As String
            Debug.WriteLine($"ERROR {message}: {ex?.Message}")
            Return message
        End Function

        Public Function ReportError(message As String, ex As Exception) As String
            Return ReportError(Nothing, message, ex)
        End Function
    End Class

    ''' <summary>A debug call the pieces make through a name (__BREnterMethod?.Invoke(...)).</summary>
    Public Class MediaDebugInvoker
        Private ReadOnly _Prefix As String

        Public Sub New(prefix As String)
            _Prefix = prefix
        End Sub

        Public Sub Invoke(Optional message As String = "")
            Debug.WriteLine($"{_Prefix} {message}")
        End Sub
    End Class

    Partial Public Module ___BRDebug
        ''' <summary>Writes the method's start at the debug mode.</summary>
        Public Sub EnterMethod(mode As DebugMode, message As String)
            Debug.WriteLine($"Enter ({mode}) {message}")
        End Sub
    End Module

    Partial Public Module MediaDebugCalls

        ''' <summary>The debug modes that mark a method's start and end, as the AI voice-track pieces name them.</summary>
        Public Const Enter As DebugMode = DebugMode.Enter
        Public Const Leave As DebugMode = DebugMode.Leave

        Private ReadOnly _Log As New MediaDebugLog

        ''' <summary>The debug log object (_DEBUG.EnterMethod()); given a message (_Debug("...")), writes it first.</summary>
        Public Function _DEBUG(Optional message As String = Nothing) As MediaDebugLog
            If message IsNot Nothing Then Debug.WriteLine(message)
            Return _Log
        End Function

        Public ReadOnly Property _BRDebug As New MediaDebugLog
        ''' <summary>The debug mode the media pieces log at.</summary>
        Public ReadOnly Property __DebugMode As DebugMode = DebugMode.Debug
        Public ReadOnly Property __BREnterMethod As New MediaDebugInvoker(">")
        Public ReadOnly Property __BRExitMethod As New MediaDebugInvoker("<")

        ''' <summary>Writes the error line and gives its text.</summary>
        Public Function __BRReportError(message As String, ex As Exception) As String
            Dim text = $"ERROR {message}: {ex?.Message}"
            Debug.WriteLine(text)
            Return text
        End Function

        Public Sub DEBUGOUT(message As String)
            Debug.WriteLine(message)
        End Sub

        Public Sub DP3(message As String)
            Debug.WriteLine(message)
        End Sub

        Public Sub DMSG(message As String)
            Debug.WriteLine(message)
        End Sub

        Public Sub DMSGX(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< {method} {message}")
        End Sub

        Public Sub DPX(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< {method} {message}")
        End Sub

        Public Sub DPE(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"> {method} {message}")
        End Sub

        Public Sub Debug_Append(message As String)
            Debug.WriteLine(message)
        End Sub

        Public Sub _DebugEnterMethod(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"> {method} {message}")
        End Sub

        Public Sub _DebugExitMethod(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< {method} {message}")
        End Sub

        Public Sub _DebugAppend(message As String, Optional mode As DebugMode = DebugMode.Debug, Optional indent As DebugIndent = DebugIndent.None)
            Debug.WriteLine($"{mode}: {message}")
        End Sub

        Public Sub DebugTimeEnter(mode As DebugMode, message As String, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"> {Date.Now:HH:mm:ss.fff} {method} {message}")
        End Sub

        Public Sub DebugTimeLeave(mode As DebugMode, message As String, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< {Date.Now:HH:mm:ss.fff} {method} {message}")
        End Sub

    End Module

End Namespace

Namespace GaldeLio.Common6

    ''' <summary>What EnterMethod answers: the pieces keep it as the text to hand to ExitMethod or as the debug mode to log at.</summary>
    Public Structure DebugMethodScope
        Public ReadOnly Property Message As String

        Public Sub New(message As String)
            Me.Message = If(message, "")
        End Sub

        ''' <summary>Writes a line within the method.</summary>
        Public Sub Append(text As String)
            Debug.WriteLine($"  {Message} {text}")
        End Sub

        Public Shared Widening Operator CType(scope As DebugMethodScope) As String
            Return scope.Message
        End Operator

        Public Shared Widening Operator CType(scope As DebugMethodScope) As DebugMode
            Return DebugMode.Debug
        End Operator
    End Structure

End Namespace
