' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log calls
' in the further spellings part 005's news, directory, database and tasks pieces use (a debug scope
' object, entry/exit/output calls, a tagged method trace). They write plain debug lines, as the rest
' of the stand-in does.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    Partial Public Module ___BRDebug

        Public Sub DebugOutput(message As String)
            Debug.WriteLine(message)
        End Sub

        Public Sub DebugMethodEntry(<CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"> {method}")
        End Sub

        Public Sub DebugMethodExit(<CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< {method}")
        End Sub

        Public Sub PostError(message As String)
            Debug.WriteLine($"Error: {message}")
        End Sub

        ''' <summary>Writes the method's entry at a debug level now and its exit when the scope is disposed.</summary>
        Public Function BRDebugSub(level As Integer, <CallerMemberName> Optional method As String = "") As IDisposable
            Return New DebugFunc(method)
        End Function

        Public Function BRReportError(message As String, ex As Exception) As String
            Debug.WriteLine($"Error: {message}: {ex?.Message}")
            Return message
        End Function

    End Module

    ''' <summary>A method's debug scope: entry when made, data lines, exit when disposed.</summary>
    Public Class DebugFunc
        Implements IDisposable

        Private ReadOnly _Method As String

        Public Sub New(<CallerMemberName> Optional method As String = "")
            _Method = method
            Debug.WriteLine($"> {method}")
        End Sub

        Public Sub AppendData(message As String)
            Debug.WriteLine($"  {_Method}: {message}")
        End Sub

        Public Sub ExitData(message As String)
            Debug.WriteLine($"< {_Method}: {message}")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Debug.WriteLine($"< {_Method}")
        End Sub
    End Class

    ''' <summary>Method traces that pair entry and exit by a tag.</summary>
    Public NotInheritable Class DebugMaster

        Private Shared _LastTag As Long

        Private Sub New()
        End Sub

        Public Shared Function newTag() As Long
            Return Threading.Interlocked.Increment(_LastTag)
        End Function

        Public Shared Sub enterMethod(tag As Long, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"> [{tag}] {method}")
        End Sub

        Public Shared Sub exitMethod(tag As Long, <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< [{tag}] {method}")
        End Sub

        Public Shared Sub append(message As String)
            Debug.WriteLine(message)
        End Sub

        Public Shared Function reportError(message As String, ex As Exception) As String
            Debug.WriteLine($"Error: {message}: {ex?.Message}")
            Return message
        End Function

    End Class

End Namespace
