' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the address of
' part 008's (the management service's) Web API, which it serves and the monitor (part 007) calls.
' Plain data.
Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Class SharedFn

        ''' <summary>The path under http://host:9180/ that the management service's Web API answers on.</summary>
        Public Const PlayoutManagementServiceBasePath As String = "BrMyriadPlayoutManagement/v6"

        ''' <summary>The management service's base address on a host, for example http://127.0.0.1:9180/BrMyriadPlayoutManagement/v6.</summary>
        Public Shared Function GetPlayoutManagementServiceAddress(host As String, port As Integer, useHttps As Boolean) As String
            Return $"{If(useHttps, "https", "http")}://{host}:{port}/{PlayoutManagementServiceBasePath}"
        End Function

    End Class

End Namespace
