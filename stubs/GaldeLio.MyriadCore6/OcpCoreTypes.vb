' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): what part 003
' (the now-playing outputs daemon) uses from it: the OCP service base path, item types, string
' encodings and station status values of the now-playing outputs, and the show information the
' playout sends. Plain data.
Namespace GaldeLio.MyriadCore6

    ''' <summary>Item types, numbered as the now-playing tag language compares them.</summary>
    Public Enum MyriadItemTypes
        Unknown = 0
        Cart = 2
        Link = 3
        Jingle = 3
        Advert = 4
        Song = 7
        Voice = 9
        NewsAudio = 41
        News = 42
        NewsStory = 43
        MultiAttributeItem
        PlaylistFolder
        SequenceItem
        Sweeper
        AiVoiceLink
        ScriptMessage
        VoxPop
        FullMedia
        AutoStartCue
        Voicetrack
        Traffic
        AudioMedia
        AutoStopPlayer
        HourStart = 100
    End Enum


End Namespace

Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Class SharedFn

        Public Const OcpServiceBasePathv6 As String = "BrMyriadOcp/v6"

    End Class

End Namespace


Namespace GaldeLio.MyriadCore6.Ocp

    ''' <summary>How text put into an output is encoded.</summary>
    Public Enum OcpStringEncodingEnum
        None = 0
        Url = 1
        UrlEncode = 1
        Xml = 2
        XmlString = 2
        JsonEncode = 3
        JavaScriptString = 3
    End Enum

End Namespace

Namespace GaldeLio.MyriadCore6.Ocp.Station

    ''' <summary>How a station's outputs stand: part 001 reads the first four names, part 003 reports the last four (the two of the same meaning with the same values).</summary>
    Public Enum OcpStationOutputsStatusEnum
        Normal
        AllOutputsOn
        SomeOutputsOff
        SomeOutputsAttendedingOrUnavailable
        Failed
        NoData
        Success = AllOutputsOn
        PartialFailure = SomeOutputsAttendedingOrUnavailable
    End Enum

    Public Enum OcpStationRunningStatusEnum
        Stopped
        Running
    End Enum

End Namespace

Namespace GaldeLio.MyriadCore6.NowPlaying

    ''' <summary>The show on air, as the playout sends it.</summary>
    Public Class ShowInformation
        Public Property Reference As Integer
        Public Property ShowName As String = ""
        Public Property ShowTitle As String = ""
        Public Property ShowPresenters As New List(Of Integer)
        Public Property UserLoginName As String = ""
        Public Property UserFullName As String = ""
    End Class

End Namespace


Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>Where a program runs (the playout controlling a station), as it reports itself.</summary>
    Partial Public Class LocationInfo
        Public Property LocationId As Integer
        Public Property LocationName As String = ""
        Public Property NetworkName As String = ""
        Public Property APIKeys As GaldeLio.MyriadCore6.ApiKeyInformation
    End Class

End Namespace
