' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): more helpers in
' the shapes part 009 (the news library) calls them: a result made from another result, a log
' line with a level, error reports with detail text, and cutting a word out of a line of text.
Namespace GaldeLio.Common6

    Partial Public Class BooleanResult

        ''' <summary>Success and error of another result (for example a failed read).</summary>
        Public Sub New(other As ResultBase)
            If other Is Nothing Then
                SetError("No result", Nothing)
            Else
                Success = other.Success
                Result = other.Success
                ErrorMessage = other.ErrorMessage
                Exception = other.Exception
            End If
        End Sub

    End Class

    Partial Public Class AppLog

        ''' <summary>Writes a debug line at a log level (1 most important .. 5 most detailed).</summary>
        Public Shared Sub Add(level As Integer, message As String)
            Debug.WriteLine($"[{level}] {message}")
        End Sub

    End Class

    Partial Public Module ___BRDebug

        Public Function ReportError(message As String, detail As Object, silent As Boolean) As String
            Debug.WriteLine($"Error: {message}: {detail}")
            Return message
        End Function

        Public Sub EnterMethod2(mode As DebugMode, message As String, method As String)
            Debug.WriteLine($"Enter {method} {message}")
        End Sub

        Public Sub ExitMethod2(mode As DebugMode, message As String, method As String)
            Debug.WriteLine($"Exit {method} {message}")
        End Sub

    End Module

    Partial Public Module ModGeneral

        ''' <summary>
        ''' The text from startPosition (1-based) up to the next separator; endPosition is set to
        ''' the separator's position (or past the end). For example ("one two", 1, " ", n) gives
        ''' "one" and n = 4.
        ''' </summary>
        Public Function ParseLine(source As String, startPosition As Integer, separator As String, ByRef endPosition As Integer,
                                  trimResult As Boolean, ignoreCase As Boolean) As String
            If String.IsNullOrEmpty(source) OrElse startPosition > source.Length Then
                endPosition = If(source, "").Length + 1
                Return ""
            End If
            Dim start = Math.Max(startPosition, 1) - 1
            Dim found = source.IndexOf(separator, start, If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
            If found < 0 Then found = source.Length
            endPosition = found + 1
            Dim text = source.Substring(start, found - start)
            Return If(trimResult, text.Trim, text)
        End Function

    End Module

End Namespace
