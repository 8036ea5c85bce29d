' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the error
' report part 005's clock-assignment piece of the remote edit hub makes on the debug mode in force, with
' its arguments named as the piece names them. It writes the error line and hands back False, so the
' failed result built from it carries the exception.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.Composition

    Public Module ResLogDebugModeReports

        <Runtime.CompilerServices.Extension>
        Public Function ReportError(mode As DebugMode, customMessage As String, exceptionObject As Exception) As Boolean
            ___BRDebug.Append($"{customMessage}: {exceptionObject?.Message}")
            Return False
        End Function

    End Module

End Namespace
