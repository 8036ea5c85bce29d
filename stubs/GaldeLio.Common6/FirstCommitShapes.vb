' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): debug-log shapes
' that first-commit lines of parts 003 to 009 call as written (a timed enter/exit block made with a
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
