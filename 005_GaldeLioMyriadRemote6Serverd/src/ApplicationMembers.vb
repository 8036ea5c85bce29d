''' <summary>
''' Application members that its code reads but that no piece of the Application declares: the
''' debug mode its own debug lines are written under (the shared debug module's).
''' </summary>
Partial Public Class Application

    Friend ReadOnly Property DebugMode As DebugMode
        Get
            Return ___BRDebug.DebugMode
        End Get
    End Property

End Class
