''' <summary>
''' Hub members that its pieces use but that no piece declares: the debug mode the hub's debug
''' lines are written under (the shared debug module's); pieces call the debug log on it; the debug
''' log the news pieces name _logger.
''' </summary>
Partial Public Class ConnectionSr

    Private ReadOnly Property DebugMode As DebugMode
        Get
            Return ___BRDebug.DebugMode
        End Get
    End Property

    ''' <summary>The debug log the news pieces write their lines to.</summary>
    Private ReadOnly _logger As New DebugLogger

End Class
