' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): invariant-culture
' text conversion used when numbers go into commands, URLs and files (part of the shared ModGeneral
' module, where part 005 names it).
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    Partial Public Module ModGeneral

        <Extension>
        Public Function ToInvariantString(value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        <Extension>
        Public Function ToInvariantString(value As Double) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
