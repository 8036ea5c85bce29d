''' <summary>
''' Hub members that the station, OCP and remote playout pieces use but that no piece declares: the
''' debug-log helpers they call under their several names (each writes a debug line through the
''' shared debug module), and the hub's debug mode under the names those pieces give it.
''' </summary>
Partial Public Class ConnectionSr

    Private ReadOnly Property _DebugMode As DebugMode
        Get
            Return ___BRDebug.DebugMode
        End Get
    End Property

    ''' <summary>The debug log the OCP pieces report errors to.</summary>
    Private ReadOnly ___DebugMode As New DebugLogger

    ''' <summary>The SignalR log the OCP pieces write to (the debug log here).</summary>
    Private ReadOnly Logging As New DebugLogger

    Private Sub DebugMethod(<Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
        ___BRDebug.EnterMethod2(___BRDebug.DebugMode, "", method)
    End Sub

    Private Sub DebugEndMethod(<Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
        ___BRDebug.ExitMethod2(___BRDebug.DebugMode, "", method)
    End Sub

    Private Sub Debug_EnterMethod(<Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
        DebugMethod(method)
    End Sub

    Private Sub Debug_ExitMethod(<Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
        DebugEndMethod(method)
    End Sub

    Private Sub Dbg(message As String)
        ___BRDebug.Append2(___BRDebug.DebugMode, message)
    End Sub

    Private Sub Debug_Append(message As String)
        Dbg(message)
    End Sub

    Private Sub LogDebug(message As String)
        Dbg(message)
    End Sub

    Private Sub DebugOutput(mode As DebugMode, message As String, method As String)
        ___BRDebug.Append2(mode, $"{method} {message}")
    End Sub

    ''' <summary>A debug line alone, as the directory pieces write it (this hub member hides the shared module's of the name).</summary>
    Private Sub DebugOutput(message As String)
        ___BRDebug.Append2(message)
    End Sub

    ''' <summary>Reports an error in the debug log and answers its text.</summary>
    Private Function Report(message As String, ex As Exception) As String
        Return ___BRDebug.ReportError(Nothing, message, ex, True, False)
    End Function

    Private Function Report(sender As Object, message As String, ex As Exception, Optional silent As Boolean = True) As String
        Return ___BRDebug.ReportError(sender, message, ex, silent, False)
    End Function

    Private Function Debug_ReportError(sender As Object, message As String, ex As Exception) As String
        Return ___BRDebug.ReportError(sender, message, ex, True, False)
    End Function

    Private Function Debug_ReportError(message As String, ex As Exception, silent As Boolean) As String
        Return ___BRDebug.ReportError(Nothing, message, ex, silent, False)
    End Function

End Class
