' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library, which no registry serves: what
' part 001's hub asks a remote media engine's client. No remote engine is reached here, so the
' question fails with that reason.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadMediaEngineCore6.Connections

    Partial Public Class MediaEngineRemoteClient

        ''' <summary>The state of the remote engine's encoders; the engine cannot be reached here.</summary>
        Public Function GetEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String)))
            Return Task.FromResult(New ObjectResult(Of List(Of String))(Nothing, "The remote media engine is not connected"))
        End Function

    End Class

End Namespace
