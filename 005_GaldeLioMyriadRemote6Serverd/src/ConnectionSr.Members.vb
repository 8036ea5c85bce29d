''' <summary>
''' Hub members that its pieces use but that no piece declares: the debug log the news pieces name
''' _logger (and D), and the error line the artist pieces write with _Debug.
''' </summary>
Partial Public Class ConnectionSr

    ''' <summary>The debug log the news pieces write their lines to.</summary>
    Private ReadOnly _logger As New HubDebugLogger

    ''' <summary>The debug log the preference and live-read pieces name D.</summary>
    Private ReadOnly D As New DebugLogger

    ''' <summary>Writes an error the artist pieces catch to the debug log.</summary>
    Private Function _Debug(message As String, ex As Exception) As String
        Return ___BRDebug.ReportError(Nothing, message, ex)
    End Function

End Class
