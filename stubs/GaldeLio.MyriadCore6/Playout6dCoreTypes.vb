' Stand-in for the maker's GaldeLio.MyriadCore6 library, which no registry serves: the plain
' types part 001 (the playout engine daemon) uses from it. Plain data.
Namespace GaldeLio.MyriadCore6

End Namespace

Namespace GaldeLio.MyriadCore6

    ''' <summary>Kinds of media item content (rotators play their related items in turn).</summary>
    Public Enum ContentTypes
        Normal = 0
        Rotator = 1
    End Enum

    ''' <summary>The API keys a location accepts on its Open API (read and write keys).</summary>
    Public Class ApiKeyInformation

        Public Class KeyInfo
            Public Property Value As String = ""
        End Class

        Public Class KeySet
            Public Property ReadKeys As New List(Of KeyInfo)
            Public Property WriteKeys As New List(Of KeyInfo)
        End Class

        Public Property OpenApi As New KeySet

    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.ServiceMessaging

    Partial Public Class TopicStructure
        Public Property TopicReference As String = ""
    End Class

    Partial Public Class QueueStructure
        Public Property QueueReference As String = ""

        Public Sub New()
        End Sub

        Public Sub New(queue As QueueEnum)
            Me.Queue = queue
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Class SharedFn

        ''' <summary>
        ''' A playout engine's Open API address: http(s)://host:port/BrMyriadPlayoutEngine/v6/api/,
        ''' with the engine reference after "v6" when it is above 0.
        ''' </summary>
        ''' <summary>The OCP service's hub address on a computer: http(s)://host:port/ and the OCP service base path (host may carry its own ":port").</summary>
        Public Shared Function GetOcpServiceAddress(computerAddress As String, defaultPort As Integer, secure As Boolean) As String
            Dim host = If(computerAddress, "").Trim
            If Not host.Contains(":") Then host &= ":" & defaultPort
            Return $"{If(secure, "https", "http")}://{host}/{OcpServiceBasePathv6}/"
        End Function

        Public Shared Function GetPlayoutEngineOpenApiEndpoint(engineReference As Integer, host As String, port As Integer, secure As Boolean) As String
            Dim suffix = If(engineReference > 0, engineReference.ToString, "")
            Return $"{If(secure, "https", "http")}://{host}:{port}/BrMyriadPlayoutEngine/v6{suffix}/api/"
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.ServiceMessaging

    ''' <summary>Event arguments that can travel between programs as a message, marked once received.</summary>
    Public Interface MessageableEventArgsBase
        Property IsReceivedMessage As Boolean
    End Interface

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class LocationInfo
        ''' <summary>Whether the location's automation can take on-air control by smart transfer.</summary>
        Public Property HasQaeSmartTransferMode As Boolean
    End Class

End Namespace
