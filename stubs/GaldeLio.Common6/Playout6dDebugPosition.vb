' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug-log
' calls that part 001's AI command piece makes through its import of GaldeLio.Common6.DebugPosition
' (the calling method named by the compiler). They write plain debug lines and nothing more.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6.DebugPosition

    Public Module DebugPositionMethods

        Public Sub Debug_EnterMethod(<CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"> {method}")
        End Sub

        Public Sub Debug_ExitMethod(Optional message As String = "", <CallerMemberName> Optional method As String = "")
            Debug.WriteLine($"< {method} {message}")
        End Sub

    End Module

End Namespace
