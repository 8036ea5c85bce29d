' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the remote
' edit server's base path and address, as part 005 and its clients build them. Plain text work.
Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Class SharedFn

        ''' <summary>The path under https://host:port/ that the remote edit server answers on.</summary>
        Public Const RemoteEditServerBasePathv6 As String = "BrMyriadRES/v6"

        ''' <summary>The remote edit server's base address on a host.</summary>
        Public Shared Function GetRemoteEditServerv6ServiceAddress(host As String, port As Integer, useHttps As Boolean) As String
            Return $"{If(useHttps, "https", "http")}://{host}:{port}/{RemoteEditServerBasePathv6}"
        End Function

    End Class

End Namespace
