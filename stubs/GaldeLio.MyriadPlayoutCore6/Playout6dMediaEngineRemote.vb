' Stand-in for the maker's media engine client (GaldeLio.MyriadMediaEngineCore6 namespace, kept
' beside the other MediaEngineRemote members in this project): what part 001 reads from a remote
' media engine when its media configuration changes. No remote engine is reached here, so these
' stay empty.
Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR

    Partial Public Class MediaEngineRemote

        Public Property RemoteMachineName As String = ""
        Public Property InstanceVersion As MyriadCore6.CoreClasses.ApplicationVersion

    End Class

End Namespace
