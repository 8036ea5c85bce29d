''' <summary>
''' A hub member that the AI voice-track pieces call but that no piece declares: a debug line at a
''' debug mode without the method's name, beside the station pieces' DebugOutput overloads (a hub
''' member of the name hides the shared debug module's).
''' </summary>
Partial Public Class ConnectionSr

    ''' <summary>The hub's debug log, as the pool pieces name it (_DEBUG.EnterMethod, .ReportError, .ExitMethod).</summary>
    Private Function _Debug() As DebugLogger
        Return D
    End Function

    Private Sub DebugOutput(mode As DebugMode, message As String)
        ___BRDebug.Append2(mode, message)
    End Sub

End Class
