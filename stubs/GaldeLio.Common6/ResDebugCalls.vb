' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log calls
' in the forms the remote edit server's hub (part 005) makes them, and its method-scope loggers
' (Using New MethodReporter(...) / New DebugMethod(Me, ...)). They write plain debug lines.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug

        Public Function ReportError(Optional context As Object = Nothing, Optional message As String = "", Optional exToLog As Exception = Nothing) As String
            Debug.WriteLine($"Error: {message}: {exToLog?.Message}")
            Return message
        End Function

        Public Sub DebugEnterMethod(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"> {method} {message}")
        End Sub

        Public Sub DebugExitMethod(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< {method} {message}")
        End Sub

        Public Sub EnterMethod2(Of T)(mode As T, message As String, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"{mode}: > {method} {message}")
        End Sub

        Public Sub ExitMethod2(Of T)(mode As T, message As String, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"{mode}: < {method} {message}")
        End Sub

        Public Sub AppendStartConstructorLine(<CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"{method}(")
        End Sub

        Public Sub AppendEndLine()
            Debug.WriteLine(")")
        End Sub

        ''' <summary>A name and its value (a text, a number...), as the hub logs a method's arguments and results.</summary>
        Public Sub Append(name As String, value As Object)
            Debug.WriteLine($"  {name}: {value}")
        End Sub

    End Module

    ''' <summary>Logs a method's entry when made and its exit when disposed.</summary>
    Public Class MethodReporter
        Implements IDisposable

        Private ReadOnly _Method As String

        Public Sub New(method As String)
            _Method = method
            Debug.WriteLine($"> {method}")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Debug.WriteLine($"< {_Method}")
        End Sub
    End Class

    ''' <summary>Logs a method's entry (with the object it runs on) when made and its exit when disposed.</summary>
    Public Class DebugMethod
        Implements IDisposable

        Private ReadOnly _Text As String

        Public Sub New(sender As Object, message As String, <CallerMemberName> Optional method As String = "")
            _Text = $"{sender?.GetType.Name}.{method} {message}"
            Debug.WriteLine($"> {_Text}")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Debug.WriteLine($"< {_Text}")
        End Sub
    End Class

End Namespace
