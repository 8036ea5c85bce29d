' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the method
' timer part 005's log pieces of the remote edit hub wrap a call in; it writes the call's start and
' its time taken to the debug log.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadCore6

    Public NotInheritable Class MethodBenchmarker
        Implements IDisposable

        Private ReadOnly _Text As String
        Private ReadOnly _Watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()

        Public Sub New(message As String, routineName As String)
            _Text = $"{routineName} {message}"
            ___BRDebug.Append("> " & _Text)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ___BRDebug.Append($"< {_Text} ({_Watch.ElapsedMilliseconds} ms)")
        End Sub

    End Class

End Namespace
