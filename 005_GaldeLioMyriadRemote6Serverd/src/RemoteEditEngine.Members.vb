''' <summary>
''' Engine members that ShutdownAsync clears but that no other piece of the engine declares: the
''' wizards and media views an interactive host would keep (the server holds none of them), and
''' the flag ShutdownAsync sets.
''' </summary>
Partial Public Class RemoteEditEngine

  Public Property ConnectionWizard As Object
  Public Property DatabaseWizard As Object
  Public Property IlsClips As Object
  Public Property IlsDownloadClips As Object
  Public Property MonitoredMedia As Object
  Public Property SendReceive As Object

  ''' <summary>The debug mode the engine's own debug lines are written under (the shared debug module's).</summary>
  Friend ReadOnly Property DebugMode As DebugMode
    Get
      Return ___BRDebug.DebugMode
    End Get
  End Property

  ''' <summary>Set once ShutdownAsync has begun.</summary>
  Public Property ShutdownCalled As Boolean

End Class
