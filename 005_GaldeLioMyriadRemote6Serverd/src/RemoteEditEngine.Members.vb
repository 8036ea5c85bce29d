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

  ''' <summary>Set once ShutdownAsync has begun.</summary>
  Public Property ShutdownCalled As Boolean

End Class
