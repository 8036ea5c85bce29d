' Polls a list of RSS or Atom feeds and turns items not seen before into new story records.
' GetNewStoriesAsync walks RssFeeds in order and loads each feed through an XmlReader. It fills
' missing item dates from feed-level dates and skips items whose date-plus-reference key the
' source configuration reports as already processed. Each remaining item becomes a Story with
' plain and HTML bodies, authors, notes, routing and overrides, wrapped in a NewStoryInfo with
' audio and image attachments. Check and retrieval times are written back onto each feed entry.
' InitialiseAsync must run first, because progress and the story's source reference are read from
' Me.Source.
Imports GaldeLio.Common6.Interfaces
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture
Imports NewsDbCoreShared
Imports System.IO
Imports System.Net.Http
Imports System.ServiceModel.Syndication
Imports System.Threading
Imports System.Xml
Imports GaldeLio.MyriadDatabaseCore6.News.Sources
Imports GaldeLio.MyriadDatabaseCore6.News.Stories

Namespace Sources
#Region "text source RSS"

    Public Class TextSourceRss
        Inherits NewsSourceTextBase

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Backing list of feeds to poll; the setter swaps Nothing for an empty list, so the feed
        ''' loop can always read Count.
        ''' </summary>
        Private _RssFeeds As List(Of TwitterRssInfo) = New List(Of TwitterRssInfo)()

        Public Property RssFeeds As List(Of TwitterRssInfo)
            Get
                Return _RssFeeds
            End Get
            Set(ByVal value As List(Of TwitterRssInfo))
                ' List.Equals compares references, so assigning the same instance raises no
                ' notification, while a different list with identical contents still does.
                If _RssFeeds Is Nothing OrElse Not _RssFeeds.Equals(value) Then
                    _RssFeeds = value

                    If _RssFeeds Is Nothing Then _RssFeeds = New List(Of TwitterRssInfo)()
                    NotifyPropertyChanged(NameOf(RssFeeds))
                End If
            End Set
        End Property

#Region "Reader"
        Public Overrides Sub ReadFromXElement(ByVal el As XElement)

        End Sub
#End Region

        ''' <summary>
        ''' Stores the source whose Progress and Reference GetNewStoriesAsync uses later; nothing
        ''' else is prepared.
        ''' </summary>
        Public Overrides Async Function InitialiseAsync(ByVal source As NewsSource) As Task
            Me.Source = source
            Await Task.CompletedTask
        End Function

        Friend Overrides Async Function GetNewStoriesAsync(ByVal source As NewsSource, ByVal ct As CancellationToken) As Task(Of List(Of NewStoryInfo))

            ' Fails before any feed is touched or any progress is changed.
            If Not My.MyWpfExtension.Computer.Network.IsAvailable Then Throw New IOException(My.Resources.NewsResources.NoNetworkConnectivityErrorText)

            Me.Source.Progress.MultiLineCaption = My.Resources.NewsResources.CheckingRSSFeedsEllipsisText
            Me.Source.Progress.CurrentActionProgress = 0

            Dim newStories As New List(Of NewStoryInfo)

            ' The loop counts from 1 so that feedIndex can drive the progress percentage after
            ' each feed.
            For feedIndex As Integer = 1 To RssFeeds.Count
                ' Cancellation seen here ends the loop and returns the stories gathered so far.
                ' Cancellation inside the item loop throws instead and discards them.
                If ct.IsCancellationRequested Then Exit For
                Dim rssFeed = RssFeeds(feedIndex - 1)
                ct.ThrowIfCancellationRequested()

                ' check the feed
                Dim newestRetrievalDateUtc As DateTime ' this should probably come from within the feed - i.e. the top story retrieval date
                ' Starts at the feed's previous retrieval time, or DateTime.MinValue if it was
                ' never retrieved; only newer items raise it.
                If rssFeed.LastRetrievalDateUtc.HasValue Then newestRetrievalDateUtc = rssFeed.LastRetrievalDateUtc.Value

                ' connect using a reader - this is a more robust way of passing dodgy XML
                Using reader = XmlReader.Create(rssFeed.SourceUri)
                    ' SyndicationFeed.Load accepts both RSS 2.0 and Atom 1.0 documents.
                    Dim feed = SyndicationFeed.Load(reader)

                    ' sometimes feeds arrive with the item fields blank - not sure why - occurs with dotnetrocks - so we'll get the feed last date and correct
                    Dim feedLastUpdatedTimestamp = feed.LastUpdatedTime
                    ' A DateTimeOffset whose DateTime equals Nothing is the default 0001-01-01
                    ' value, meaning the feed gave no update time.
                    If feedLastUpdatedTimestamp.DateTime = Nothing Then
                        Try
                            Dim Pubdate = feed.ElementExtensions.FirstOrDefault(Function(ByVal [extension] As SyndicationElementExtension) String.Equals([extension].OuterName, "pubdate", StringComparison.InvariantCultureIgnoreCase))
                            If Pubdate IsNot Nothing Then
                                Dim feedpubdate As Date
                                ' If parsing fails, the timestamp stays at its default; any
                                ' exception from reading the element is swallowed.
                                If Date.TryParse(Pubdate.GetObject(Of XElement), feedpubdate) Then feedLastUpdatedTimestamp = feedpubdate
                            End If
                        Catch ex As Exception
                            ' safe to ignore
                        End Try
                    End If

                    ' Set before the items are read so that it can serve as the last date fallback
                    ' below.
                    rssFeed.LastCheckedDateUtc = DateTime.UtcNow

                    ' read off the stories from the feed
                    For Each item As SyndicationItem In (From i In feed.Items Order By i.PublishDate.UtcDateTime, i.LastUpdatedTime.UtcDateTime).ToList()
                        ct.ThrowIfCancellationRequested()

                        ' Items are visited oldest first. A missing publish date falls back to the
                        ' feed's update time, then the feed pubdate element, then this check time.
                        ' A missing update time copies the publish date. So an undated item in a
                        ' feed with only a pubdate element gets that date for both.
                        Try
                            ' fallback defaults
                            If item.PublishDate.DateTime = Nothing Then item.PublishDate = feed.LastUpdatedTime
                            If item.PublishDate.DateTime = Nothing Then item.PublishDate = feedLastUpdatedTimestamp
                            If item.PublishDate.DateTime = Nothing Then item.PublishDate = rssFeed.LastCheckedDateUtc.Value
                            If item.LastUpdatedTime.DateTime = Nothing Then item.LastUpdatedTime = item.PublishDate
                        Catch ex As Exception
                            ' safe to ignore
                        End Try

                        ' work out of the story is new
                        Dim oredrPubDate As DateTime = item.LastUpdatedTime.UtcDateTime
                        ' Uses the item Id, else its base URI, else its first link; Trim turns
                        ' Nothing into an empty string.
                        Dim uniquereference As String = Trim(If(item.Id, If(item.BaseUri?.ToString(), item.Links.FirstOrDefault()?.Uri?.ToString())))
                        ' Putting the update time in the key means an item republished with a new
                        ' update time is treated as new again.
                        Dim externalreference As String = $"{oredrPubDate}:{uniquereference}"

                        If Not source.Configuration.AlreadyProcessedStory($"{externalreference}") Then
                            ' get the RSS creation date for the latest story
                            If oredrPubDate > newestRetrievalDateUtc Then newestRetrievalDateUtc = oredrPubDate

                            ' this is a new story - generate the records
                            Dim s As New GaldeLio.MyriadDatabaseCore6.News.Stories.Story() With {.Title = item.Title?.Text, .SourceReference = Me.Source.Reference, .Category = rssFeed.Category}
                            ' The summary becomes plain text. The raw text is kept as WebBodyShort
                            ' only when the HTML conversion changed it.
                            Dim textbody As String = If(item.Summary?.Text, "")
                            s.BodyShort = NewsDbCoreShared.HtmlHelper.HtmlToText(textbody)

                            If s.BodyShort <> textbody Then s.WebBodyShort = textbody

                            ' The full body prefers text content and falls back to the summary.
                            textbody = If(TryCast(item.Content, TextSyndicationContent)?.Text, textbody)
                            s.Body = NewsDbCoreShared.HtmlHelper.HtmlToText(textbody)
                            If s.Body <> textbody Then s.WebBody = textbody

                            ' only take the content author
                            If feed.Authors IsNot Nothing AndAlso feed.Authors.Count <> 0 Then
                                Dim authors As String() = (From author In feed.Authors Select Join(New String() {author.Name, author.Email, author.Uri}, ";")).ToArray()

                                For j As Integer = 0 To authors.Count - 1
                                    authors(j) = authors(j).Trim(";"c)
                                Next

                                s.Author = Join(authors, " / ")

                            Else
                                ' Without feed-level authors, the item Id stands in as the author.
                                s.Author = item.Id
                            End If

                            ' contributors
                            s.Notes &= IIf(item.Contributors.Any(), My.Resources.NewsResources.ContributorsColonText & " " & Join((From contributor In item.Contributors Select contributor.Name).ToArray(), " / ") & Environment.NewLine & Environment.NewLine, "")

                            ' feed copyright
                            If feed.Copyright IsNot Nothing Then
                                s.Notes &= feed.Copyright.Text & Environment.NewLine & Environment.NewLine
                            End If

                            s.CreatedDateUtc = item.PublishDate.UtcDateTime
                            ' LastModifiedDateUtc is set only when the update time is later than
                            ' the default date.
                            If item.LastUpdatedTime.UtcDateTime > Nothing Then s.LastModifiedDateUtc = item.LastUpdatedTime.UtcDateTime
                            s.HyperLink = uniquereference
                            s.ExternalReference = uniquereference

                            ' apply routing info
                            source.DoPriorityRouting(s, "")
                            ' Category routing is given just the feed's single category.
                            source.DoCategoryRouting(s, New String() {rssFeed.Category.ToString()}.ToList())

                            ' apply overrides info
                            source.DoTextOverrides(s)

                            ' form up the story info
                            Dim storyInfo = New NewStoryInfo() With {.StoryObject = s, .Type = NewStoryInfo.NewStoryTypeEnum.StoryObject}

                            ' we can auto-add audio files and pictures at this point
                            Dim audiofiles As New List(Of RemoteAttachment)

                            ' look for linked attachments (usually MP3s)
                            For Each extension In item.ElementExtensions
                                ' Enclosure audio of type mpeg or ogg is always collected,
                                ' regardless of AutoAssignAudio.
                                If extension.OuterName.ToLower() = "enclosure" Then
                                    Using rdr = extension.GetReader()
                                        Dim url = If(rdr.GetAttribute("url"), "")
                                        Dim type = If(rdr.GetAttribute("type"), "")
                                        Select Case type.ToLower()
                                            Case "audio/mpeg", "audio/ogg"
                                                audiofiles.Add(New RemoteAttachment() With {.RemoteLocation = url, .MimeType = type})
                                        End Select
                                    End Using
                                End If
                            Next

                            ' Linked audio is added only when AutoAssignAudio is on and no
                            ' enclosure already has the same URL, compared case-insensitively.
                            ' Images are added only when the feed has CaptureImages set.
                            For Each link In (From l In item.Links Where l.MediaType IsNot Nothing).ToList()
                                Select Case link.MediaType.ToLower().Trim()
                                    Case "audio/mpeg", "audio/ogg"
                                        ' podcast files
                                        If Not Me.Source.Configuration.AutoAssignAudio OrElse (From m As RemoteAttachment In audiofiles Where String.Equals(m.RemoteLocation, link.Uri.ToString(), StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault() IsNot Nothing Then

                                        Else
                                            audiofiles.Add(New RemoteAttachment() With {.RemoteLocation = link.Uri.ToString(), .MimeType = link.MediaType})
                                        End If
                                    Case "image/png", "image/jpeg", "image/gif"
                                        ' pictures
                                        If rssFeed.CaptureImages Then storyInfo.Attachments.Add(New RemoteAttachment() With {.RemoteLocation = link.Uri.ToString(), .MimeType = link.MediaType})
                                End Select
                            Next


                            storyInfo.AudioFiles = audiofiles
                            storyInfo.ExternalReference = s.ExternalReference
                            ' UniqueReference carries the date-keyed key used for the processed
                            ' check, while ExternalReference carries the bare reference.
                            storyInfo.UniqueReference = externalreference
                            storyInfo.SourceItem = rssFeed.SourceUri

                            newStories.Add(storyInfo)
                        End If

                    Next

                    ' At verbose debug levels the feed is fetched a second time over HTTP and
                    ' saved raw.
                    If ___BRDebug.DebugMode > DebugModes.InfoTrace Then Await DumpRssFeedAsync(rssFeed)
                End Using

                ' Written back even when no item was new, so the value is then unchanged, or
                ' MinValue for a feed never retrieved.
                rssFeed.LastRetrievalDateUtc = newestRetrievalDateUtc
                ' VB's / gives a Double, so for example the second of four feeds reports 50.
                Me.Source.Progress.CurrentActionProgress = feedIndex / RssFeeds.Count * 100
            Next

            ' Caption and progress are cleared only on normal completion; a thrown exception
            ' leaves them as they were.
            Me.Source.Progress.MultiLineCaption = ""
            Me.Source.Progress.CurrentActionProgress = 0

            Return newStories
        End Function

        ''' <summary>
        ''' Downloads the feed through the shared HttpController and writes its raw text to the
        ''' debug folder. Any failure is swallowed, so dumping cannot interrupt story retrieval.
        ''' </summary>
        Private Async Function DumpRssFeedAsync(ByVal feed As TwitterRssInfo) As Task
            If feed IsNot Nothing Then
                Try
                    Using response = Await HttpController.Instance.GetAsync(feed.SourceUri)
                        Dim contents As String
                        contents = Await response.Content.ReadAsStringAsync()
                        ' The file name is the feed URI plus .txt, passed through SanitiseString
                        ' before being combined with the debug path.
                        File.WriteAllText(Path.Combine(___BRDebug.SharedConfig.DebugFilesPath, ModGeneral.SanitiseString(feed.SourceUri & ".txt")), contents)
                    End Using
                Catch ex As Exception

                End Try
            End If
        End Function

    End Class
#End Region

End Namespace
