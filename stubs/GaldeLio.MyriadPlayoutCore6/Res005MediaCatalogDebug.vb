' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the debug
' line that part 005's ConnectionSr-Media.ReadMediaPackets writes as Debug("..."), in the namespace only that piece
' imports (elsewhere the project's Debug alias names the shared debug module). It writes a plain line.
Namespace GaldeLio.MyriadPlayoutCore6.ResourceService

    Public Module ResourceServiceDebug

        Public Sub Debug(message As String)
            System.Diagnostics.Debug.WriteLine(message)
        End Sub

    End Module

End Namespace
