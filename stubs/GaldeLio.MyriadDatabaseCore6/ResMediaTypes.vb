' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' media library's plain data as the remote edit hub's media, favourites, importer-group and AI
' voice-track pieces (part 005) read and write it -- adverts, jumps, custom
' fields, mass changes, import wizard items, statistics, pool (PromoOnly) tracks. Plain data.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadMedia

        ''' <summary>Whether a list of artists or titles takes those in use, those unused, or all.</summary>
        Public Enum MediaFieldInUseEnum
            All = 0
            InUse = 1
            NotInUse = 2
        End Enum

        ''' <summary>What adding an item to a deck does with its category.</summary>
        Public Enum AddItemToDeckActionEnum
            Add = 0
            Move = 1
            Copy = 2
        End Enum

        ''' <summary>What an export to a transport file takes.</summary>
        Public Class ExportTransportFileParams
            Public Property IncludeAudio As Boolean = True
            Public Property IncludeImages As Boolean = True
        End Class

        ''' <summary>A pool (PromoOnly) search's options.</summary>
        Public Class PoolSearchParams
            Public Property Page As Integer?
            Public Property Count As Integer?
        End Class

    End Class

    ''' <summary>A range of media ids set aside (for example for a user or a capture source).</summary>
    Partial Public Class MediaRange
        Public Property MediaId As Integer
        Public Property UserReference As Integer
        Public Property Description As String = ""
    End Class

    ''' <summary>A custom field a media item can carry.</summary>
    ''' <summary>A jump to a media id with a caption (personal or shared).</summary>
    Public Class MediaJumpItem
        Public Property MediaId As Integer
        Public Property Caption As String = ""
    End Class

    ''' <summary>An item's id and when it last changed.</summary>
    Public Class MediaItemsModifiedSinceResult
        Public Property MediaId As Integer
        Public Property LastModifiedUtc As Date?
    End Class

    ''' <summary>The media library's counts.</summary>
    Public Class MediaStatistics
        Public Property TotalItems As Integer
    End Class

    ''' <summary>How many items carry an attribute value at a station.</summary>
    Public Structure ItemCountByAttributeStructure
        Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
        Public Property AttributeNumber As Integer
        Public Property ItemCount As Integer
    End Structure

    Public Class ReadStationsItemCountsByAttributesParams
        Public Property AttributeTypes As New List(Of AttributeTypeInfo.AttributesTypeEnum)
    End Class

    ''' <summary>An AI voice-link template.</summary>
    Public Class AiVoiceLinkTemplateInformation
        Public Property Reference As Integer
        Public Property StationId As Integer = -1
        Public Property Name As String = ""
    End Class

    ''' <summary>A task that publishes a log item's recording to Mixcloud.</summary>
    Partial Public Class PublishItemToMixcloudMyriadTask
        Inherits MediaMyriadTaskBase

        Public Class PublishItemToMixcloudTaskParams
            Public Property MediaId As Integer
        End Class
    End Class

    ''' <summary>How a deck's items are read.</summary>
    Public Enum ReadDeckItemsOrderEnum
        Natural = 0
        MediaId = 1
        ItemTitle = 2
    End Enum

    ''' <summary>A media item in a deck, with its deck place.</summary>
    Public Class MediaDeckItemExtended
        Public Sub New()
        End Sub

        Public Sub New(item As MediaItem)
            Me.Item = item
        End Sub

        Public Property Item As MediaItem
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports.Media

    ''' <summary>The report of future moves in a date range.</summary>
    Public Class MediaFutureMovesReport
        Public Class MediaFutureMovesReportParams
            Public Property StationId As Integer
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Adverts

    Public Class Advertiser
        Public Property Reference As Integer
        Public Property Name As String = ""
    End Class

    ''' <summary>One line of an advert's booking.</summary>
    Public Class AdvertLine
        Public Property Reference As Integer
        Public Property MediaId As Integer
        Public Property StationId As Integer?
    End Class

    Public Class AdvertViewModel
        Public Property MediaId As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports.Adverts

    Public Class LogAdvertInformationResult
    End Class

    Public Class AdvertReportDay
        Public Property DateLocal As Date
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Media.MassChange

    ''' <summary>A change made to many media items at once.</summary>
    Partial Public Class MassChangeMediaParams
    End Class

    ''' <summary>What the mass-change view shows for a station.</summary>
    Public Class MassChangeMediaDisplayInfo
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MediaImportWizard

    ''' <summary>How the media import wizard imports a list of items.</summary>
    Public Class RemoteMediaImporterSettings
        Public Property MaxPreviewItems As Integer
    End Class

    Public Class MediaImportItem
        Public Property MediaId As Integer
        Public Property ItemTitle As String = ""
    End Class

    Public Class MediaImportSummary
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.PromoOnly

    ''' <summary>A track of the pool (PromoOnly) service.</summary>
    Public Class TrackListingBase
        Public Property TrackId As Long
        Public Property Title As String = ""
    End Class

    Public Class TrackDay
        Public Property DateLocal As Date
        Public Property Tracks As New List(Of TrackListingBase)
    End Class

    Public Class QuickSearchResponse
        Public Property Tracks As New List(Of TrackListingBase)
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.AiVoiceLinks

    ''' <summary>The outside AI voice-link services whose tags can be read.</summary>
    Public Enum ExternalAiVoiceLinkProviderEnum
        None = 0
        FuturiAudiAi = 1
    End Enum

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.ImporterGroups

    ''' <summary>An importer group's name and reference, for lists.</summary>
    Public Class ImporterGroupInfo
        Public Property Reference As Integer
        Public Property GroupName As String = ""
        Public Property LocationId As Integer
        Public Property IsEnabled As Boolean
    End Class

    Public Class WriteImporterGroupParams
    End Class

    Partial Public Class GroupSettings

        Public Enum CheckTypeEnum
            Interval = 0
            Hourly = 1
            Daily = 2
        End Enum

        Public Overridable Property CheckType As CheckTypeEnum
        Public Overridable Property IsCollapsed As Boolean
        Public Overridable Property CheckAtDaily As TimeSpan
        Public Overridable Property CheckAtHourly As TimeSpan

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Media

    ''' <summary>A quick search: text matched against titles and artists.</summary>
    Public Class QuickSearchMediaParams
        Public Property SearchText As String = ""
        Public Property MaxResults As Integer
    End Class

    Public Class QuickSearchResults
        Public Property Items As New MediaItems
    End Class

End Namespace


Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MediaItemAttributeCopier

        ''' <summary>What a copy of attributes changed, and what it warned about.</summary>
        Public Class CopyResult
            Inherits ResultBase

            Public Sub New()
                Success = True
            End Sub

            Public Sub New(ex As Exception)
                SetError(Nothing, ex)
            End Sub

            ''' <summary>A copy that did not run, with another result's outcome (for example a failed read of the items).</summary>
            Public Sub New(fromResult As ResultBase)
                CopyOutcomeFrom(fromResult)
            End Sub

            Public Property ChangedItems As New List(Of Integer)
            Public Property Warnings As New List(Of String)
        End Class

    End Class

    ''' <summary>A voice model an AI voice service offers.</summary>
    Public Class VoiceModel
        Public Property ModelId As String = ""
        Public Property Name As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadPublicData.Core.Artists

    ''' <summary>A shared collection of artist groups (the public data service's).</summary>
    Public Class MPDArtistGroupCollectionInfo
        Public Property CollectionId As Integer
        Public Property Name As String = ""
    End Class

    Public Class MPDArtistGroupCollection
        Inherits MPDArtistGroupCollectionInfo
    End Class

End Namespace
