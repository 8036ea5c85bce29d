' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): writing
' a remote user's preferences out when the session ends, as the remote edit server (part 005) does.
Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Class RemotePreferences
        ''' <summary>Writes the preferences to their file (when they have one).</summary>
        Public Sub Flush()
            Save()
        End Sub
    End Class

End Namespace
