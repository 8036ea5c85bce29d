' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log
' calls in the further shapes part 001 (the playout engine daemon) makes: on a debug mode value,
' on a DebugLogger (with its assertion), and the module's short forms. They write plain debug lines
' and nothing more.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6.Debugging

    ''' <summary>Debug-log calls made on a debug mode value (the area being logged); in scope where this namespace is imported (part 001's ApplicationEngineShared.CloseStation: DebugMode.EnterMethod2()).</summary>
    Public Module DebugModeExtensions

        <Extension>
        Public Sub EnterMethod2(mode As DebugMode, Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"{mode}: > {method} {message}")
        End Sub

        <Extension>
        Public Sub ExitMethod2(mode As DebugMode, Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"{mode}: < {method} {message}")
        End Sub

    End Module

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class DebugLogger

        Public Sub EnterMethod(<CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"> {method}")
        End Sub

        Public Sub ExitMethod(message As String, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< {method} {message}")
        End Sub

        ''' <summary>Checks a condition as Debug.Assert does, in the caller's debug builds only (Processor.LegacyCommands's Debug.Assert).</summary>
        <Conditional("DEBUG")>
        Public Sub Assert(condition As Boolean)
            System.Diagnostics.Debug.Assert(condition)
        End Sub

        ''' <summary>Logs the exit and hands back the value the method returns.</summary>
        Public Function ExitMethod(Of T)(value As T, message As String, <CallerMemberName> Optional method As String = "") As T
            Debug.WriteLine($"< {method} {message}")
            Return value
        End Function

    End Class

    Partial Public Module ___BRDebug

        Public Sub DebugEnterMethod(mode As DebugMode, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"{mode}: > {method}")
        End Sub

        Public Sub DebugExitMethod(mode As DebugMode, message As String, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"{mode}: < {method} {message}")
        End Sub

        Public Sub DebugAppend(message As String)
            Debug.WriteLine(message)
        End Sub

    End Module

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class DebugLogger

        Public Sub EnterMethod(mode As DebugMode, Optional message As String = "", Optional method As String = "", Optional indent As DebugIndent = DebugIndent.None)
            Debug.WriteLine($"{mode}: > {method} {message}")
        End Sub

        Public Sub ExitMethod(mode As DebugMode, Optional message As String = "", Optional method As String = "", Optional indent As DebugIndent = DebugIndent.None)
            Debug.WriteLine($"{mode}: < {method} {message}")
        End Sub

        Public Function ReportError(description As String, ex As Exception, isSevere As Boolean) As String
            Return ReportError(description, ex, True, isSevere)
        End Function

        ''' <summary>Appends a line of a debug area (the form part 001's OCP link calls).</summary>
        Public Sub Append(message As String, mode As DebugMode)
            Debug.WriteLine($"{mode}: {message}")
        End Sub

    End Class

    Partial Public Module ___BRDebug

        Public Sub ExitMethod(method As String, message As String)
            Debug.WriteLine($"< {method} {message}")
        End Sub

        Public Sub ExitMethod(mode As DebugMode, message As String)
            Debug.WriteLine($"{mode}: < {message}")
        End Sub

        Public Sub ExitMethod(mode As DebugMode, parameters As String, message As String)
            Debug.WriteLine($"{mode}: < {parameters} {message}")
        End Sub

        ''' <summary>Closes a method entry that has not been closed yet (this log keeps no open entries, so it writes the exit).</summary>
        Public Sub ExitMethodIfNecessary(mode As DebugMode, parameters As String)
            Debug.WriteLine($"{mode}: < {parameters}")
        End Sub

    End Module

End Namespace
