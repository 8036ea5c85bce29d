' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the playout
' program's Web API address that part 005's Station controller calls (port and path as part 007
' polls it) and a queue addressed to one station's program. Plain helpers.
Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Class SharedFn
        ''' <summary>The playout program's Web API: http(s)://host:9180/BrMyriadPlayout/v6/api/ (the port given, else 9180).</summary>
        Public Shared Function GetPlayoutOpenApiEndpoint(host As String, port As Integer?, secure As Boolean) As String
            Return $"{If(secure, "https", "http")}://{host}:{If(port, 9180)}/BrMyriadPlayout/v6/api/"
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.ServiceMessaging

    Partial Public Class QueueStructure
        ''' <summary>The queue of a kind for one station (its reference).</summary>
        Public Sub New(queue As QueueEnum, queueReference As String)
            Me.Queue = queue
            Me.QueueReference = If(queueReference, "")
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Class SharedFn
        ''' <summary>An OCP program's Web API: http(s)://host:9180/BrMyriadOcp/v6/api/ (the port given, else 9180), where part 003 serves it.</summary>
        Public Shared Function GetOCPOpenApiEndpoint(uri As String, Optional port As Integer? = Nothing, Optional secure As Boolean = False) As String
            Return $"{If(secure, "https", "http")}://{uri}:{If(port, 9180)}/{OcpServiceBasePathv6}/api/"
        End Function
    End Class

End Namespace
