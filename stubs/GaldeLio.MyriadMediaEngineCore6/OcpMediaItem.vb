' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (media engine core, not served by
' any registry): the media item that part 003 (the now-playing outputs daemon) reads through its tag
' language, with the timing, copyright, image and attribute data it reads. Plain data; the item's XML
' form carries the plain fields so that a copy made through SetXml reads the same values back.
Imports System.Xml.Linq

Namespace GaldeLio.MyriadMediaEngineCore6

    Public Enum FieldContentsTypeEnum
        All
        Basic
    End Enum

    Public Enum EndingTypeEnum
        Unknown
        Fade
        Cold
    End Enum

    ''' <summary>A marker in an item (intro, hook, extro, loop).</summary>
    Public Class MediaTiming
        Public Property Start As TimeSpan
        Public Property [End] As TimeSpan
        Public ReadOnly Property Length As TimeSpan
            Get
                Return If([End] > Start, [End] - Start, TimeSpan.Zero)
            End Get
        End Property
        Public ReadOnly Property Middle As TimeSpan
            Get
                Return TimeSpan.FromTicks(Start.Ticks + Length.Ticks \ 2)
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Start.ToString
        End Function
    End Class

    Partial Public Class MediaLength
        Public Property Length As TimeSpan
    End Class

    Partial Public Class MediaImage
        Public Property Location As String = ""
        Public Property MediumThumbnailLocation As String = ""
    End Class

    Public Class ArtistInfo
        Public Property ArtistId As Integer
        Public Property ArtistName As String = ""
    End Class

    Public Class CopyrightInfo
        Public Property Composer As String = ""
        Public Property CopyrightTitle As String = ""
        Public Property Custom1 As String = ""
        Public Property Custom2 As String = ""
        Public Property Custom3 As String = ""
        Public Property Custom4 As String = ""
        Public Property HasMusicDurationOverride As Boolean
        Public Property HasTotalDurationOverride As Boolean
        Public Property ISRC As String = ""
        Public Property MusicDuration As TimeSpan
        Public Property TotalDuration As TimeSpan
        Public Property Performer As String = ""
        Public Property Promoter As String = ""
        Public Property Publisher As String = ""
        Public Property RecordLabel As String = ""
        Public Property RecordingNumber As String = ""
    End Class

    Partial Public Class MediaItem

        Public Property MediaId As Integer
        Public Property ItemTitle As String = ""
        Public Property ItemTitleId As Integer
        Public Property ItemType As MyriadCore6.MyriadItemTypes
        Public Property ItemDescription As String = ""
        Public Property DisplayAs As String = ""
        Public Property DisplayBy As String = ""
        Public Property Artists As New List(Of ArtistInfo)
        Public Property Intro As New MediaTiming
        Public Property Hook As New MediaTiming
        Public Property Extro As New MediaTiming
        Public Property Loops As New List(Of MediaLoopTiming)
        Public Property MediaLength As New MediaLength
        Public Property Ending As EndingTypeEnum
        Public Property ImageLocations As New List(Of MediaImage)
        Public Property Notes As New List(Of MediaNote)
        Public Property Copyright As New CopyrightInfo
        Public Property CustomFields As New Dictionary(Of Integer, String)
        Public Property AudioFormat As Multimedia6.AudioFormat
        Public Property TextColor As MediaItemColor
        Public Property BackColor As MediaItemColor
        Public Property ContentType As MyriadCore6.MediaContentTypesEnum
        Public Property ContentExists As MyriadCore6.ContentExistsEnum
        Public Property LocalContentExists As Boolean
        Public Property MediaLocation As String = ""
        Public Property DeleteDateTime As Date?
        Public Property LastModifiedDateTime As Date?
        Public Property FirstReleaseYear As Integer?
        Public Property Guid As Guid
        Public Property IngestCategoryName As String = ""
        Public Property SavedInDatabase As Boolean
        Public Property ShouldHaveMediaLength As Boolean

        Public ReadOnly Property ArtistNames As String
            Get
                Return String.Join(", ", Artists.Where(Function(a) Not String.IsNullOrWhiteSpace(a.ArtistName)).Select(Function(a) a.ArtistName))
            End Get
        End Property

        Public Property TotalLength As TimeSpan
            Get
                Return MediaLength.Length
            End Get
            Set(value As TimeSpan)
                MediaLength.Length = value
            End Set
        End Property

        Public ReadOnly Property HasNotes As Boolean
            Get
                Return Notes.Any
            End Get
        End Property

        Public Function ItemTypeDescription(Optional index As Integer = 0) As String
            Return ItemType.ToString
        End Function

        Public Function EndingDescription() As String
            Return Ending.ToString
        End Function

        Public Sub CheckContentExists()
            ' An item imported into the library keeps its file where it was imported from.
            Dim location = If(MediaLocation > "", MediaLocation, OriginalMediaLocation)
            LocalContentExists = location > "" AndAlso IO.File.Exists(location)
            ContentExists = If(LocalContentExists, MyriadCore6.ContentExistsEnum.Exists, MyriadCore6.ContentExistsEnum.Missing)
        End Sub

        ''' <summary>The numbers of the item's attributes (ItemAttributes) of the type at the station.</summary>
        Public Function GetAttributeNumbers(stationId As Integer, attributeType As Integer) As List(Of Integer)
            Return ItemAttributes.Where(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType).Select(Function(a) a.AttributeNumber).ToList
        End Function

        Public Function GetFirstAttribute(stationId As Integer, attributeType As Integer) As Integer
            Return GetAttributeNumbers(stationId, attributeType).FirstOrDefault
        End Function

        Public Shared Function GetIsItemTypeCategorisable(itemType As MyriadCore6.MyriadItemTypes) As Boolean
            Return itemType <> MyriadCore6.MyriadItemTypes.Unknown
        End Function

        Public Shared Function GetItemTypeHasExtendedAttributes(itemType As MyriadCore6.MyriadItemTypes) As Boolean
            Return itemType <> MyriadCore6.MyriadItemTypes.Unknown
        End Function

        ''' <summary>The item's plain fields as XML.</summary>
        Public Function Xml(Optional fieldContents As FieldContentsTypeEnum = FieldContentsTypeEnum.All) As XElement
            Dim el As New XElement("mediaItem",
                                   New XElement("mediaId", MediaId),
                                   New XElement("itemTitle", ItemTitle),
                                   New XElement("itemType", CInt(ItemType)),
                                   New XElement("displayAs", DisplayAs),
                                   New XElement("displayBy", DisplayBy),
                                   New XElement("mediaLocation", MediaLocation),
                                   New XElement("length", MediaLength.Length.Ticks))
            For Each artist In Artists
                el.Add(New XElement("artist", New XAttribute("id", artist.ArtistId), artist.ArtistName))
            Next
            Return el
        End Function

        Public Function SetXml(el As XElement, Optional fullRead As Boolean = True) As Boolean
            If el Is Nothing Then Return False
            MediaId = CInt(If(el.Element("mediaId")?.Value, "0"))
            ItemTitle = If(el.Element("itemTitle")?.Value, "")
            ItemType = CType(CInt(If(el.Element("itemType")?.Value, "0")), MyriadCore6.MyriadItemTypes)
            DisplayAs = If(el.Element("displayAs")?.Value, "")
            DisplayBy = If(el.Element("displayBy")?.Value, "")
            MediaLocation = If(el.Element("mediaLocation")?.Value, "")
            MediaLength.Length = TimeSpan.FromTicks(CLng(If(el.Element("length")?.Value, "0")))
            Artists = el.Elements("artist").Select(Function(a) New ArtistInfo With {.ArtistId = CInt(a.Attribute("id").Value), .ArtistName = a.Value}).ToList
            Return True
        End Function

    End Class

End Namespace

Namespace GaldeLio.Multimedia6

    Partial Public Class AudioFormat
        Public Property FormatType As Integer
        Public Property Description As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6

    ''' <summary>An artist's account elsewhere (e.g. a social handle).</summary>
    Public Class ArtistExternalInfo
        Public Enum ExternalInfoTypesEnum
            Unknown = 0
            TwitterAcct = 25
        End Enum
        Public Property ArtistId As Integer
        Public Property ExternalInfoType As ExternalInfoTypesEnum
        Public Property Information As String = ""
    End Class

    ''' <summary>Text helpers of the media engine.</summary>
    Public NotInheritable Class MediaEngineCoreMethods
        Private Sub New()
        End Sub
        ''' <summary>The text without any part in angle brackets: "Song <radio edit>" gives "Song".</summary>
        Public Shared Function RemoveTextInChevrons(text As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            Return System.Text.RegularExpressions.Regex.Replace(text, "\s*<[^>]*>", "").Trim()
        End Function
    End Class

    ''' <summary>A view of an application log for a window; this daemon has none, so it only keeps the log.</summary>
    Public Class AppLogViewModel
        Public ReadOnly Property AppLog As Common6.AppLog
        Public Sub New(log As Common6.AppLog)
            AppLog = log
        End Sub
    End Class

End Namespace
