' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the debug calls
' that part 005's hub chains onto the result it is about to return
' (`Return New X(...).ReportDebugResult(DebugMode.Inner, "reason")`, `.ReportDebugError(...)`), on
' news search results and on plain ObjectResults alike. They write a plain debug line and hand back
' the same result.
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    Public Module ResultDebugExtensions

        <Extension>
        Public Function ReportDebugResult(Of T As ResultBase)(result As T, mode As DebugMode, Optional message As String = "", Optional value As Object = Nothing) As T
            Debug.WriteLine($"{mode}: result {message} {value}")
            Return result
        End Function

        <Extension>
        Public Function ReportDebugError(Of T As ResultBase)(result As T, mode As DebugMode, Optional message As String = "", Optional errorText As String = "") As T
            Debug.WriteLine($"{mode}: error {message} {errorText}")
            Return result
        End Function

    End Module

End Namespace
