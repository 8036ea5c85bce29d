''' <summary>
''' Hub members that its pieces use but that no piece declares: the debug log the news pieces name
''' _logger.
''' </summary>
Partial Public Class ConnectionSr

    ''' <summary>The debug log the news pieces write their lines to.</summary>
    Private ReadOnly _logger As New DebugLogger

End Class
