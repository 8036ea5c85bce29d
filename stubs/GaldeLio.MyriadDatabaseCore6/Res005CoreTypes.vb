' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' database types that part 005's hub core carries through its contracts (presets, reports,
' credentials, play history, artist groups, adverts, live-read scripts, initial set-up, log display
' items). Plain data; the members are those the hub's pieces use.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.Presets

    Public Enum PresetTypeEnum
        Unknown = 0
        AutoComplete = 1
        MediaSearch = 2
        LogSearch = 3
    End Enum

    ''' <summary>A named preset: the name and the value kept under it.</summary>
    Public Class PresetItem
        Public Property PresetName As String = ""
        Public Property PresetValue As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports

    ''' <summary>A line of a report: a caption and its value.</summary>
    Public Class ReportItem
        Public Property Caption As String = ""
        Public Property Value As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Credentials

    Public Enum CredentialTypeEnum
        Unknown = 0
        Login = 1
        ApiKey = 2
        OAuth = 3
    End Enum

    ''' <summary>A stored credential's description (its secret only when asked for).</summary>
    Public Class CredentialInfo
        Public Property Reference As Integer
        Public Property StationId As Integer
        Public Property CredentialType As CredentialTypeEnum
        Public Property Name As String = ""
        Public Property UserName As String = ""
        Public Property Secret As String = ""
    End Class

    ''' <summary>A credential as it is written.</summary>
    Public Class Credential
        Inherits CredentialInfo
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Interface IPlayLog

        ''' <summary>Which play-log lines to read.</summary>
        Class ReadDisplayItemsParams
            Public Property StationId As Integer
            Public Property StartDateTimeUtc As Date
            Public Property EndDateTimeUtc As Date
            Public Property LocationId As Integer
            Public Property UseItemType As Boolean
            Public Property ItemType As Integer
        End Class

    End Interface

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.PlayHistory

    ''' <summary>A play-log line as a client shows it.</summary>
    Public Class PlayLogItemViewModel
        Public Property MediaId As Integer
        Public Property Title As String = ""
        Public Property Artist As String = ""
        Public Property PlayedDateTimeUtc As Date
    End Class

    ''' <summary>A copyright report's format.</summary>
    Public Class CopyrightReportFormat
        Public Property Name As String = ""
    End Class

    ''' <summary>A copyright report's line.</summary>
    Public Class CopyrightReportResultItem
        Public Property MediaId As Integer
        Public Property Title As String = ""
        Public Property Artist As String = ""
        Public Property PlayCount As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Adverts

    ''' <summary>An advert: its media item and booking details.</summary>
    Public Class Advert
        Public Property MediaId As Integer
        Public Property StationId As Integer?
    End Class

    ''' <summary>Which adverts to read.</summary>
    Public Class ReadAdvertsParams
        Public Property StationId As Integer?
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>An artist group: its name and member artists.</summary>
    Public Class ArtistGroupInfo
        Public Property ArtistGroupId As Integer
        Public Property Name As String = ""
    End Class

    Partial Public Class MyriadDatabaseBase

        ''' <summary>A live-read script's reference and title.</summary>
        Public Class LiveReadScriptInfo
            Public Property Reference As String = ""
            Public Property Title As String = ""
        End Class

    End Class

    ''' <summary>What the first set-up of a new database is given.</summary>
    Public Class InitialDatabaseSetupParams
        Public Property ImportCategoriesDatabaseFilename As String = ""
    End Class

    Partial Public Interface ILog

        ''' <summary>Log items for display between two sequences.</summary>
        Class ReadDisplayItemsResult
            Public Property Items As New LogItems
        End Class

    End Interface

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>What a user may do in the playout system.</summary>
    Public Class MyriadPermissions
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Connections

    Partial Public Class AuthorizeByApiKeyAttribute
        ''' <summary>True when a user's security token may stand for an API key (part 005's actions).</summary>
        Public Property AllowAccessViaUserToken As Boolean
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>What a new station is created with.</summary>
        Public Class CreateStationParams
        End Class

    End Class

    Partial Public Class MyriadLog

        ''' <summary>The voice-track placeholder found or made for a log position.</summary>
        Public Class ReadOrCreateVtPlaceholderResult
            Inherits ResultBase

            Public Sub New()
            End Sub

            Public Sub New(errorMessage As String, ex As Exception)
                SetError(errorMessage, ex)
            End Sub
        End Class

        ''' <summary>The tags an AI voice link's script may use.</summary>
        Public Class AvailableAiVoiceLinkTags
        End Class

        ''' <summary>The words an AI voice says differently, and what it says for them.</summary>
        Public Class AiVoiceReplacementWordsDictionaryResult
            Inherits ResultBase
        End Class

    End Class

    ''' <summary>A word and what an AI voice says in its place.</summary>
    Public Class AiVoiceReplacementWordPair
        Public Property Word As String = ""
        Public Property Replacement As String = ""
    End Class

    ''' <summary>The phrases AI voice links are made from.</summary>
    Public Class AiVoiceLinkPhrasesCollection
    End Class

    ''' <summary>A system prompt for the AI that writes voice links.</summary>
    Public Class MPDSystemPrompt
        Public Property Name As String = ""
        Public Property Prompt As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports

    ''' <summary>A play-log line as it is exported.</summary>
    Partial Public Class PlayLogExportItem
        Public Property MediaId As Integer
        Public Property Title As String = ""
        Public Property Artist As String = ""
        Public Property PlayedDateTimeUtc As Date
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    ''' <summary>A task's status as the task manager reports it.</summary>
    Public Class MyriadTaskStatus
        Public Property TaskGuid As Guid
        Public Property Status As MyriadTaskBase.TaskStatusEnum
        Public Property Progress As ProgressClass
        Public Property TaskResult As Object
    End Class

End Namespace
