' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): debug-log shapes
' that parts 003 to 009 call (a timed enter/exit block made with a
' debug mode, the log called with a message for such a block, the older name of the debug-mode
' values). Like the rest of the debug stand-in, they write plain debug lines and nothing more.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    ''' <summary>Writes an enter line now and an exit line when disposed, for the debug mode given.</summary>
    Public Class EnterExit
        Implements IDisposable

        Private ReadOnly _caller As String

        Public Sub New(mode As DebugMode, <CallerMemberName> Optional caller As String = "")
            _caller = caller
            Debug.WriteLine($"Enter {caller} ({mode})")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Debug.WriteLine($"Exit {_caller}")
        End Sub

    End Class

    Partial Public Class DebugLogger

        ''' <summary>An enter/exit block for this log with the message given (BRDebug("...")).</summary>
        Default Public ReadOnly Property Block(message As String) As DebugFunction
            Get
                Return New DebugFunction(Me, message, "")
            End Get
        End Property

    End Class

    ''' <summary>The debug-mode values under their older name, as DebugMode's.</summary>
    Public Enum DebugModes
        InfoTrace = DebugMode.Info
    End Enum

End Namespace

Namespace Global

    ''' <summary>
    ''' The debug mode in force read by its bare name (Select Case DebugMode, If DebugMode = ...). It
    ''' stands in the global namespace so that the name is found before the DebugMode enum of the
    ''' imported namespace; DebugMode.Debug and the like still name the enum's values.
    ''' </summary>
    Public Module DebugModeValue

        Public ReadOnly Property DebugMode As GaldeLio.Common6.DebugMode
            Get
                Return GaldeLio.Common6.___BRDebug.DebugMode
            End Get
        End Property

    End Module

End Namespace

Namespace GaldeLio.Common6.DebugModeCalls

    ''' <summary>
    ''' The log called through the debug mode in force (DebugMode.EnterMethod(...), as part 009
    ''' writes it): extensions of the mode, so they stand apart from ___BRDebug's members of the same
    ''' names; part 009 imports this namespace. (No AppendException here: part 009's own unqualified
    ''' AppendException(ex) calls would then be ambiguous with ___BRDebug's.)
    ''' </summary>
    Public Module DebugModeLog

        <Extension>
        Public Sub EnterMethod(mode As DebugMode)
            Debug.WriteLine($"Enter ({mode})")
        End Sub

        <Extension>
        Public Sub EnterMethod(mode As DebugMode, format As String, ParamArray args() As Object)
            Debug.WriteLine($"Enter ({mode}) {If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args))}")
        End Sub

        <Extension>
        Public Sub ExitMethod(mode As DebugMode, Optional message As String = "")
            Debug.WriteLine($"Exit ({mode}) {message}")
        End Sub

        <Extension>
        Public Sub Append(mode As DebugMode, message As String)
            Debug.WriteLine($"{mode}: {message}")
        End Sub

    End Module

End Namespace

Namespace GaldeLio.Common6.ImportExport.Base

    ''' <summary>
    ''' The debug log under the name Debugger, in the namespace part 009's NewsDatabase.DefaultDataAndSaveSettings imports for
    ''' it (Debugger.EnterMethod(), Debugger.Append(...)); found there before System.Diagnostics'.
    ''' </summary>
    Public NotInheritable Class Debugger

        Public Shared ReadOnly Property DebugMode As DebugMode
            Get
                Return ___BRDebug.DebugMode
            End Get
        End Property

        Public Shared Sub EnterMethod(<CallerMemberName> Optional caller As String = "")
            Debug.WriteLine($"Enter {caller}")
        End Sub

        Public Shared Sub ExitMethod(<CallerMemberName> Optional caller As String = "")
            Debug.WriteLine($"Exit {caller}")
        End Sub

        Public Shared Sub Append(message As String)
            Debug.WriteLine(message)
        End Sub

        Public Shared Sub Append(mode As DebugMode, message As String)
            Debug.WriteLine($"{mode}: {message}")
        End Sub

    End Class

End Namespace
