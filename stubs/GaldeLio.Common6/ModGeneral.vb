' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): general helpers
' that the parts call, doing their work for real.
Namespace GaldeLio.Common6

    Partial Public Module ModGeneral

        ''' <summary>Value of the first argument of the form "name=value" (name matched ignoring case); "" when absent.</summary>
        Public Function GetArgStringSection(args() As String, name As String) As String
            If args Is Nothing Then Return ""
            Dim prefix As String = name & "="
            For Each arg As String In args
                If arg IsNot Nothing AndAlso arg.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                    Return arg.Substring(prefix.Length)
                End If
            Next
            Return ""
        End Function

    End Module

End Namespace
