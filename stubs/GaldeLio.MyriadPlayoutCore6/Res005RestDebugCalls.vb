' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' error report part 005's ConnectionSr-Credentials.StationCredentialsLogHoursAndTestTask makes on the debug mode (DebugMode.ReportError(
' message:=, ex:=)). It stands in a namespace only that piece imports: as an extension in the shared
' DebugModeCalls namespace, its module would make the unqualified ReportError calls of part 009 (and
' of part 005's other pieces) ambiguous with ___BRDebug's. It writes a plain debug line.
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR.Common.EditEngine

    Public Module EditEngineDebugModeCalls

        <Extension>
        Public Function ReportError(mode As DebugMode, message As String, ex As Exception) As String
            Debug.WriteLine($"{mode}: Error: {message}: {ex?.Message}")
            Return message
        End Function

    End Module

End Namespace
