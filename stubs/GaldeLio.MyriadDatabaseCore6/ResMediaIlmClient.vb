' Stand-in for the maker's GaldeLio.IlmClient library (not served by any registry; it stands here,
' in the database library that calls it): the music service (ILM) account and track data the
' remote edit server (part 005) asks for. The service cannot be reached here. Plain data.
Namespace GaldeLio.IlmClient

    Public Class UserInfo
        Public Property UserName As String = ""
    End Class

    ''' <summary>Identifies a track of the service.</summary>
    Public Class IlmTrackIdentifier
        Public Property TrackId As String = ""
    End Class

    ''' <summary>A track the service found.</summary>
    Public Class AssetsResultDto
        Public Property Id As String = ""
        Public Property Title As String = ""
        Public Property Artist As String = ""
    End Class

    Public Class SearchCommercialParameters
        Public Property Page As Integer
        Public Property PageSize As Integer
    End Class

End Namespace
