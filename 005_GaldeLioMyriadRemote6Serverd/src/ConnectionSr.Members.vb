''' <summary>
''' Hub members that its pieces use but that no piece declares: the debug mode the hub's debug
''' lines are written under (the shared debug module's); pieces call the debug log on it.
''' </summary>
Partial Public Class ConnectionSr

    Private ReadOnly Property DebugMode As DebugMode
        Get
            Return ___BRDebug.DebugMode
        End Get
    End Property

End Class
