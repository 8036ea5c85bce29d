''' <summary>
''' Hub members that media pieces call but that no piece declares -- among them: a debug line at a
''' debug mode without the method's name, beside the station pieces' DebugOutput overloads (a hub
''' member of the name hides the shared debug module's).
''' </summary>
Partial Public Class ConnectionSr

    ''' <summary>The hub's debug log, as the pool pieces name it (_DEBUG.EnterMethod, .ReportError, .ExitMethod).</summary>
    Private Function _Debug() As DebugLogger
        Return D
    End Function

    ''' <summary>
    ''' Runs a task the hub has prepared and handed to the task manager (ConnectionSr-Media.MixcloudAndItemTitles
    ''' starts it so, unawaited).
    ''' </summary>
    Friend Shared Function DoConnectionTaskAsync(task As MyriadDatabaseCore6.MediaMyriadTaskBase) As Task(Of BooleanResult)
        Return Threading.Tasks.Task.FromResult(task.StartTask())
    End Function

    Private Sub DebugOutput(mode As DebugMode, message As String)
        ___BRDebug.Append2(mode, message)
    End Sub

End Class
