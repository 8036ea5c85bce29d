' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the method
' entry/exit lines of the shared debug log (BRDebug) as part 003's settings and station loader call
' them. Plain debug logging.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    Partial Public Class DebugLogger

        Public Sub ExitMethod()
            Debug.WriteLine("<")
        End Sub

    End Class

End Namespace
