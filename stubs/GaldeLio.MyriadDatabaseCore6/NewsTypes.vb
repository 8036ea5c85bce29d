' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' news data types (stories, bulletins, categories, send-to locations, settings, edit history) that
' part 009 (the news library) reads and writes, written plainly with the members it uses.
' Enum members that the code spells in several ways are aliases of one value.
Imports System.Text.RegularExpressions

Namespace GaldeLio.MyriadDatabaseCore6.News

    ''' <summary>What stories and bulletins share.</summary>
    Public MustInherit Class NewsItemBase
        Public Property Reference As Integer
        Public Property Title As String = ""
        Public Property Category As Integer
        Public Property CreatedDateUtc As Date?
        Public Property LastModifiedDateUtc As Date?
        Public Property IsEdited As Boolean
    End Class

    Public Class EditHistoryItem
        Public Property TimestampUtc As Date?
        Public Property LocationName As String
        Public Property LoginName As String
        Public Property Notes As String
        Public Property ItemTitle As String
        Public Property ItemType As Enums.NewsItemTypeEnum
    End Class

    ''' <summary>A font for story HTML, stored in the settings as JSON.</summary>
    Public Class HtmlFont
        Public Sub New()
        End Sub

        Public Sub New(name As String, color As System.Windows.Media.Color, isBold As Boolean, Optional isItalic As Boolean = False, Optional isUnderline As Boolean = False, Optional size As Single = 10)
            Me.Name = name
            Me.Color = color
            Me.IsBold = isBold
            Me.IsItalic = isItalic
            Me.IsUnderline = isUnderline
            Me.Size = size
        End Sub

        Public Property Name As String = ""
        Public Property Size As Single
        Public Property IsBold As Boolean
        Public Property IsItalic As Boolean
        Public Property IsUnderline As Boolean
        Public Property Color As System.Windows.Media.Color = System.Windows.Media.Colors.Black

        ''' <summary>The font the JSON describes, or Nothing for empty or unreadable text.</summary>
        Public Shared Function FromJson(json As String) As HtmlFont
            If String.IsNullOrWhiteSpace(json) Then Return Nothing
            Try
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of HtmlFont)(json)
            Catch ex As Newtonsoft.Json.JsonException
                Return Nothing
            End Try
        End Function

        Public Function ToJson() As String
            Return Newtonsoft.Json.JsonConvert.SerializeObject(Me)
        End Function
    End Class

    Public Class SearchNewsEditHistoryParams
        Public Property StartDateUtc As Date?
        Public Property EndDateUtc As Date?
        Public Property ItemType As Enums.NewsItemTypeEnum?
        Public Property LocationName As String
        Public Property LoginName As String
        Public Property Notes As String
        Public Property MaxResults As Integer = 100
    End Class

    ''' <summary>The bulletin part of the news service contract.</summary>
    Public Interface INewsBulletinSr
        Function ReadBulletinEditHistoryAsync(reference As Integer) As Task(Of GaldeLio.Common6.ObjectResult(Of List(Of EditHistoryItem)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.Enums

    Public Enum NewsItemTypeEnum
        None = 0
        Story = 1
        NewsStory = 1
        Bulletin = 2
        NewsBulletin = 2
        Category = 3
        EditHistory = 4
        BulletinEditHistory = 5
        AudioFile = 6
        Media = 7
        UserMedia = 8
        Clock = 9
        StoryItem = 10
        StoryEventAttachments = 11
        StoryFileHandler = 12
        ''' <summary>Bulletin item kinds of a legacy (v4) database.</summary>
        StoryOrHotTake = 1
        Audio = 6
        CommV = 13
    End Enum


    ''' <summary>Story categories with a fixed meaning.</summary>
    Public Enum StoryCategoryEnum
        NewStory = 100
        Archive = 900
    End Enum

    Public Enum NewsApplicationTypeEnum
        Unknown = 0
        NewsEditor = 1
        RemoteServer = 2
        CaptureService = 3
        RemoteEditServer
    End Enum

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.Database

    ''' <summary>The story categories a new database gets, by reference.</summary>
    Public Enum DefaultStoryCategoryKeyEnum
        NewStories = 100
        Archive = 900
    End Enum

    ''' <summary>A node of a category tree (story and bulletin categories, priorities, destinations).</summary>
    Public Class Category
        ''' <summary>The category a new story starts in.</summary>
        Public Const NewCategory As Integer = 100

        Public Property Reference As Integer
        Public Property ParentReference As Integer
        Public Property ParentCategory As Integer
        Public Property Description As String = ""
        Public Property SortKey As Integer
        Public Property IndentLevel As Integer
        Public Property KillHours As Integer
        Public Property ArchiveHours As Integer
        Public Property BackColour As Integer = &HFFFFFF
        Public Property ForeColour As Integer
        Public Property UserLong As Integer
        Public Property IconReference As String = ""
        Public Property DefaultCategoryKey As Integer
        Public Property WriteToScriptFile As Boolean
        Public Property IsEdited As Boolean
        Public Property IsExpanded As Boolean
        Public Property Categories As New List(Of Category)

        Public Sub AddCategory(category As Category)
            category.ParentReference = Reference
            category.ParentCategory = Reference
            category.IndentLevel = IndentLevel + 1
            Categories.Add(category)
        End Sub

        ''' <summary>This category and every category below it, parents first.</summary>
        Public Function GetSelfAndDescendants() As IEnumerable(Of Category)
            Dim list As New List(Of Category) From {Me}
            For Each c In Categories
                list.AddRange(c.GetSelfAndDescendants)
            Next
            Return list
        End Function

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    ''' <summary>The news database's settings (rows of [DatabaseSettings]) and its cached lists.</summary>
    Public Class NewsDatabaseSettings

        Public Enum TwitterPostFieldEnum
            [Default] = 0
            ShortBody = 1
        End Enum

        Public Class BulletinSettings
            Public Property AnywhereBulletinReaderUseHighRateAudio As Boolean
        End Class

        Public Property StoryCategories As New List(Of Category)
        Public Property BulletinCategories As New List(Of Category)
        Public Property StoryPriorities As New List(Of Category)
        Public Property Destinations As New List(Of Category)
        Public Property SendToLocations As New List(Of SendTo.SendToLocation)
        Public Property HtmlTemplateFiles As New List(Of String)
        Public Property Bulletins As New BulletinSettings

        Public Property ArchiveAudioRangeStart As Integer = 9900
        Public Property ArchiveAudioRangeEnd As Integer = 9999
        Public Property AudioCaptureRangeStart As Integer
        Public Property AudioCaptureRangeEnd As Integer
        Public Property DeleteStoryAudio As Boolean = True
        Public Property UpdateAudioWithStoryDetails As Boolean
        Public Property UpdateStoriesWithAudioChanges As Boolean = True
        Public Property AlwaysCreatePeakFiles As Boolean
        Public Property UseHighRateAudio As Boolean
        Public Property WarnForAudioInCaptureRange As Boolean = True

        Public Property ReadWordsPerMinute As Integer = 180
        Public Property HighlightWords As New List(Of String)
        Public Property HighlightWordsLastRead As Date
        Public Property StoryHighlightFont As HtmlFont
        Public Property StoryBodyFont As HtmlFont
        Public Property AllowImages As Boolean = True
        Public Property RestrictImageSize As Boolean
        Public Property MaxImageHeight As Integer = 600
        Public Property MaxImageWidth As Integer = 800
        Public Property RestrictMaxImages As Boolean
        Public Property MaxImages As Integer = 3
        Public Property ImageBackColour As Integer = -1
        Public Property StoriesShowUsed As Boolean
        Public Property WarnBodyNotWebBodyChanged As Boolean = True
        Public Property WarnTitleNotWebTitleChanged As Boolean = True
        Public Property WarnNoAudioOutCue As Boolean = True
        Public Property WarnNoBody As Boolean = True
        Public Property WarnNoWebBody As Boolean
        Public Property WarnNoWebShortBody As Boolean
        Public Property WarnNoWebSubTitle As Boolean
        Public Property WarnNoWebTitle As Boolean
        Public Property WebTitleWarnChars As Integer = 254
        Public Property WebTitleLimitChars As Integer = 254
        Public Property WebSubTitleWarnChars As Integer = 254
        Public Property WebSubTitleLimitChars As Integer = 254

        Public Property FacebookEnabled As Boolean
        Public Property TwitterEnabled As Boolean
        Public Property UseTwitterAppAuth As Boolean = True
        Public Property TwitterUsername As String = ""
        Public Property TwitterAccessToken As String = ""
        Public Property TwitterAccessTokenSecret As String = ""
        Public Property TwitterPrefix As String = ""
        Public Property TwitterSuffix As String = ""
        Public Property TwitterPostField As TwitterPostFieldEnum = TwitterPostFieldEnum.Default

        ''' <summary>
        ''' Wraps each highlight word found in the HTML text (whole words, ignoring case, outside
        ''' tags) in a span of the given colour. True when any word was found.
        ''' </summary>
        Public Function MarkHighlightWords(ByRef html As String, color As System.Windows.Media.Color) As Boolean
            If String.IsNullOrEmpty(html) OrElse HighlightWords Is Nothing OrElse HighlightWords.Count = 0 Then Return False
            Dim found As Boolean = False
            Dim css = $"color:#{color.R:X2}{color.G:X2}{color.B:X2}"
            For Each word In HighlightWords.Where(Function(w) Not String.IsNullOrWhiteSpace(w))
                Dim pattern = "(?<![\w<])(" & Regex.Escape(word.Trim) & ")(?![^<]*>)(?!\w)"
                If Regex.IsMatch(html, pattern, RegexOptions.IgnoreCase) Then
                    found = True
                    html = Regex.Replace(html, pattern, $"<span style=""{css}"">$1</span>", RegexOptions.IgnoreCase)
                End If
            Next
            Return found
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.Stories

    ''' <summary>The story priorities a new database gets (Normal, Important, Flash).</summary>
    Public Enum StoryPriorityEnum
        Normal = 1
        MoreImportant = 2
        MostImportant = 3
    End Enum

    <Flags>
    Public Enum SearchFlagsEnum
        None = 0
        Title = 1
        Headline = 1
        StoryTitle = 1
        BulletinName = 1
        Body = 2
        Author = 4
        ApprovedBy = 8
    End Enum

    Public Enum SortOrderEnum
        Unknown = 0
        CreatedAscending = 1
        CreationAsc = 1
        OldestFirst = 1
        CreatedDescending = 2
        CreationDesc = 2
        NewestFirst = 2
        ModifiedAscending = 3
        LastModifiedAsc = 3
        MODIFIED_DATE_ASC = 3
        ModifiedDescending = 4
        LastModifiedDesc = 4
        MODIFIED_DATE_DESC = 4
        DateModifiedDescending = 4
        RecentlyModifiedFirst = 4
        TitleAscending = 5
        TitleAsc = 5
        TITLE = 5
        BEST_MATCH_ASC = 6
        BEST_MATCH_DESC = 7
        NewestMostRelevantFirst = 7
        PRIORITY_DATE = 8
        PriorDesc = 8
    End Enum

    ''' <summary>What a story list shows of a story.</summary>
    Public Class StoryInfo
        Inherits NewsItemBase

        <Flags>
        Public Enum StoryFlagsEnum
            None = 0
            Approved = 1
            fInStoryLink = 2
        End Enum

        Public Property GUID As Guid
        Public Property Author As String = ""
        Public Property ApprovedBy As String = ""
        Public Property Priority As Integer
        Public Property Used As String = ""
        Public Property Flags As StoryFlagsEnum
        Public Property HasHighlightWords As Boolean
        Public Property MediaAttachments As New List(Of StoryMediaAttachment)
    End Class

    Public Class Story
        Inherits StoryInfo

        Public Property Body As String = ""
        Public Property BodyShort As String = ""
        Public Property WebTitle As String = ""
        Public Property WebSubTitle As String = ""
        Public Property WebBody As String = ""
        Public Property WebBodyShort As String = ""
        Public Property DabBody As String
        Public Property Notes As String = ""
        Public Property Cut As String = ""
        Public Property OutCue As String = ""
        Public Property HyperLink As String = ""
        Public Property ExternalReference As String = ""
        Public Property OriginalAudioFile As String = ""
        Public Property SourceReference As Integer
        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date
        Public Property DeleteDateUtc As Date
        Public Property WordsPerMinute As Single
        Public Property ItemType As Enums.NewsItemTypeEnum = Enums.NewsItemTypeEnum.Story
        ''' <summary>Folder that holds the story's files (News\StoryFiles).</summary>
        Public Property AttachmentBase As String = ""
        ''' <summary>Names of the image files attached to the story.</summary>
        Public Property Attachments As New List(Of String)

        Public ReadOnly Property LastModifiedDateLocal As Date
            Get
                Return DateTime.SpecifyKind(LastModifiedDateUtc.GetValueOrDefault, DateTimeKind.Utc).ToLocalTime
            End Get
        End Property

        ''' <summary>Records an image file that is already in the story's folder.</summary>
        Public Sub AddExistingAttachment(filename As String)
            If Not String.IsNullOrWhiteSpace(filename) AndAlso Not Attachments.Contains(filename) Then Attachments.Add(filename)
        End Sub
    End Class

    ''' <summary>A media item (audio) attached to a story.</summary>
    Public Class StoryMediaAttachment
        Public Property Reference As Integer
        Public Property StoryReference As Integer
        Public Property MediaId As Integer
        Public Property Position As Integer
        Public Property Title As String = ""
        Public Property Artist As String = ""
        Public Property Duration As TimeSpan
        Public Property MediaExists As Boolean
    End Class

    Public Class SearchStoriesParams
        Public Property SearchQuery As String = ""
        Public Property SearchFlags As SearchFlagsEnum = SearchFlagsEnum.None
        Public Property SortOrder As SortOrderEnum = SortOrderEnum.Unknown
        Public Property Category As Integer
        Public Property Priority As Integer
        Public Property StartDateUtc As Date?
        Public Property EndDateUtc As Date?
        Public Property ResultsStartOffset As Integer
        Public Property MaxResults As Integer = 100
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.Bulletins

    Public Class Bulletin
        Inherits NewsItemBase

        Public Enum BulletinTypeEnum
            Standard = 0
        End Enum

        Public Property BulletinTime As Integer
        Public Property BulletinType As BulletinTypeEnum
        Public Property IsLocked As Boolean
        Public Property MaxRecordingLength As Integer
        Public Property PadList As String
        Public Property PadPauses As Integer
        Public Property PostRecordingTasks As String
        Public Property RecordingMediaId As Integer
        Public Property UsedCount As Integer
        Public Property UsedHistory As String
        Public Property Items As New List(Of BulletinItem)

        Public Sub AppendItem(item As BulletinItem)
            item.Position = Items.Count
            Items.Add(item)
        End Sub
    End Class

    Public Class BulletinItem
        Public Property Reference As Integer
        Public Property Position As Integer
        Public Property ItemType As Enums.NewsItemTypeEnum
        Public Property Item As Object
        Public Property ReferenceTime As Integer
        Public Property AudioDuration As Integer
        Public Property IsLocked As Boolean
        Public Property BulletinAmends As String
    End Class

    Public Class BulletinInfo
        Inherits NewsItemBase
        Public Property IsLocked As Boolean
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.SendTo

    ''' <summary>Where a story can be sent: a folder (text/audio files) or a CMS publisher.</summary>
    Public Class SendToLocation

        Public Enum SendToFileTypeEnum
            None = 0
            CMS = 1
            MyriadNewsCMS = 1
            CmsPublish = 1
        End Enum

        Public Property ID As Integer
        Public Property Description As String = ""
        Public Property FileType As SendToFileTypeEnum
        Public Property ItemType As Enums.NewsItemTypeEnum
        Public Property FilePath As String = ""
        Public Property FilenameFormat As String = ""
        Public Property FilenamePrefix As String = ""
        Public Property FilenameSuffix As String = ""
        Public Property AudioFormat As New GaldeLio.Multimedia6.AudioFormat
        Public Property IsEdited As Boolean
        ''' <summary>Settings of a CMS location (a CMSSettings); Nothing for others.</summary>
        Public Property Settings As Object

        Public ReadOnly Property AudioFormatSerialisation As String
            Get
                Return AudioFormat?.LegacySerialisation
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    ''' <summary>What a CMS publish passes on: the category and the dates the story runs between.</summary>
    Public Class SendToParams
        Public Property CategoryReference As Integer
        Public Property StartDateUtc As Date?
        Public Property EndDateUtc As Date?
    End Class

End Namespace
