' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): plain data that part 005's station, OCP and AI voice link hub pieces take
' and answer: a station's credentials to write or check, the station info to write or check, export
' summaries, credential checks with their social lists, OCP output write options, and AI voice link
' results.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.StationExports

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface IStationSr

        ''' <summary>Which of a station's credentials are written or checked.</summary>
        Enum CredentialsTypeEnum
            Bluesky = 0
            Facebook = 1
            OCPBluesky = 2
            OCPFacebookPages = 3
            MyriadRemoteConnection = 4
            MainlogsDropbox = 5
            AdvertlogsDropbox = 6
        End Enum

        ''' <summary>A station's credentials of one type, as a client sends them.</summary>
        Class WriteCredentialsParam
            Public Property CredentialsType As CredentialsTypeEnum
            Public Property Username As String = ""
            Public Property Password As String = ""
            Public Property HostName As String = ""
            Public Property Token As String = ""
            Public Property RefreshToken As String = ""
            Public Property FacebookPageId As String = ""
            Public Property ConnectionNumber As Integer
        End Class

        ''' <summary>A station's details to write; new stations are created.</summary>
        Class WriteStationInfoParams
            Public Property StationInfo As StationInfo
            Public Property IsNewStation As Boolean
            Public Property BDotRInfo As Object
        End Class

        ''' <summary>A station's details to check before they are written.</summary>
        Class ValidateStationInfoParams
            Public Property StationInfo As StationInfo
            Public Property IsNewStation As Boolean
            Public Property BDotRInfo As Object
        End Class

        ''' <summary>The summary of one of a station's log exports.</summary>
        Class AvailableStationExportInfo
            Public Property ExportType As StationExportTypeEnum
            Public Property Description As String = ""
            Public Property Summary As String = ""
            Public Property SupportedFeatures As List(Of String)
        End Class

    End Interface

    ''' <summary>Whether a station's credentials were accepted by the service they are for.</summary>
    Public Class ValidateStationCredentialsResult
        Inherits BooleanResult
        Public Sub New()
        End Sub
        Public Sub New(result As Boolean)
            MyBase.New(result)
        End Sub
        Public Sub New(other As ResultBase)
            MyBase.New(other)
        End Sub
        Public Sub New(other As BooleanResult)
            MyBase.New(CType(other, ResultBase))
        End Sub
        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub
    End Class

    ''' <summary>Bluesky credentials checked: the account's handle and its lists (URI, name).</summary>
    Public Class ValidateBlueskyCredentialsResult
        Inherits ValidateStationCredentialsResult
        Public Property Handle As String = ""
        Public Property BlueskyLists As Dictionary(Of String, String)
        Public Sub New(result As Boolean)
            MyBase.New(result)
        End Sub
        Public Sub New(other As ResultBase)
            MyBase.New(other)
        End Sub
        Public Sub New(other As BooleanResult)
            MyBase.New(CType(other, ResultBase))
        End Sub
    End Class

    ''' <summary>A social account's lists (URI, name), as the station's credentials reach them.</summary>
    Public Class ReadSocialMediaListsResult
        Inherits BooleanResult
        Public Property Lists As Dictionary(Of String, String)
        Public Sub New()
        End Sub
        Public Sub New(successful As Boolean)
            MyBase.New(successful)
        End Sub
        Public Sub New(other As ResultBase)
            MyBase.New(other)
        End Sub
        Public Sub New(other As BooleanResult)
            MyBase.New(CType(other, ResultBase))
        End Sub
        Public Sub New(ex As Exception)
            MyBase.New(ex)
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IVoiceTracksSr

        ''' <summary>An AI voice link whose script was written, with its log item; or why not.</summary>
        Class GenerateAiVoiceLinkScriptResult
            Inherits BooleanResult
            Public Property AiVoiceLinkItem As AiVoiceLinkItem
            Public Property LogItem As LogItem
            Public Sub New()
                MyBase.New(True)
            End Sub
            Public Sub New(other As ResultBase)
                MyBase.New(other)
            End Sub
            Public Sub New(ex As Exception)
                MyBase.New(ex)
            End Sub
        End Class

        ''' <summary>An AI voice link placed in the log, with its log item and the items around it; or why not.</summary>
        Class AutoPlaceAiVoiceLinkResult
            Inherits BooleanResult
            Public Property AiVoiceLinkItem As AiVoiceLinkItem
            Public Property LogItem As LogItem
            Public Property RelatedItems As List(Of LogItem)
            Public Sub New()
                MyBase.New(True)
            End Sub
            Public Sub New(other As ResultBase)
                MyBase.New(other)
            End Sub
            Public Sub New(ex As Exception)
                MyBase.New(ex)
            End Sub
        End Class

    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    ''' <summary>The remote edit server's own history event ids.</summary>
    Public Enum RemoteEvents
        Unknown = 0
        AttributesEdited = 2001
    End Enum

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Interface IStationSr
        ''' <summary>The export settings and log dates to write an export log for.</summary>
        Class CreateStationExportLogParams
            Public Property Settings As MyriadDatabaseCore6.StationExports.IStationExportSettings
            Public Property StartDateUtc As Date
            Public Property EndDateUtc As Date
        End Class
    End Interface

End Namespace
