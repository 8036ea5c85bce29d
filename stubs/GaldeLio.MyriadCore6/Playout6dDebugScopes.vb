' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the scoped
' debug-log calls part 001's command processor makes on its debug mode value
' (Using DebugMode.EnterMethod(...) ... DebugMode.ExitMethod(...)), and an exception's text for
' results, in a namespace that Processor.CommandProcessing imports and no other file does, so that bare
' EnterMethod/ExitMethod calls elsewhere still mean the debug module's. They write plain debug
' lines and nothing more.
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadCore6.Editing

    Public Module Playout6dDebugScopeExtensions

        ''' <summary>Writes the entry line (format and arguments) and gives a scope whose disposal writes the leaving line.</summary>
        <Extension>
        Public Function EnterMethod(mode As DebugMode, format As String, ParamArray args() As Object) As IDisposable
            Dim text As String = If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args))
            Debug.WriteLine($"{mode}: > {text}")
            Return New DebugScope(mode)
        End Function

        ''' <summary>Writes the leaving line with the values given.</summary>
        <Extension>
        Public Sub ExitMethod(mode As DebugMode, ParamArray values() As Object)
            Debug.WriteLine($"{mode}: < {String.Join(" ", If(values, New Object() {}))}")
        End Sub

        ''' <summary>The exception's message (its whole text in a debug build).</summary>
        <Extension>
        Public Function ToStringIfDebug(ex As Exception) As String
            If ex Is Nothing Then Return ""
#If DEBUG Then
            Return ex.ToString
#Else
            Return ex.Message
#End If
        End Function

        Private NotInheritable Class DebugScope
            Implements IDisposable
            Private ReadOnly _mode As DebugMode
            Public Sub New(mode As DebugMode)
                _mode = mode
            End Sub
            Public Sub Dispose() Implements IDisposable.Dispose
                Debug.WriteLine($"{_mode}: <")
            End Sub
        End Class

    End Module

End Namespace
