' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' debug-log calls part 005's database and directory pieces make on a debug mode -- an error report
' with a sender and a formatted line -- in the namespace only those pieces import, so they stand
' apart from ___BRDebug's members of the same names. They write plain debug lines.
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadRemote6.Core.Interfaces

    Public Module NewsDirDebugModeCalls

        <Extension>
        Public Function ReportError(mode As DebugMode, sender As Object, message As String, ex As Exception) As String
            Debug.WriteLine($"{mode}: Error: {message}: {ex?.Message}")
            Return message
        End Function

        <Extension>
        Public Sub Append2(mode As DebugMode, format As String, ParamArray args As Object())
            Debug.WriteLine($"{mode}: {String.Format(format, args)}")
        End Sub

    End Module

End Namespace
