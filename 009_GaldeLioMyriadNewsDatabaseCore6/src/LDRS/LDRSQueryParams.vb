' Holds an optional offset and named query parameters, each with several values.
Imports System.Collections.Generic

Namespace LDRS

Public Class LDRSQueryParams
    Public Property Offset As Integer?
    Public Property QueryParams As New Dictionary(Of String, List(Of String))
End Class

End Namespace
