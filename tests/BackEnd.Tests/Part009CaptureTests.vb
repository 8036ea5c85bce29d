Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Linq
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources
Imports Xunit

''' <summary>
''' Part 009's capture sources, as NewsSource drives them: stories read from an RSS feed (a file
''' and a local HTTP server), from the LDRS service (a local HTTP server) and from story files in
''' a folder. Writing the captured stories needs SQL Server and is not run here.
''' </summary>
Public Class Part009CaptureTests

    ''' <summary>
    ''' Two-item RSS 2.0 feed shared by the RSS tests. The first item's description is
    ''' entity-escaped HTML with bold markup and carries an audio enclosure; the second is plain
    ''' text with a later publication time and no enclosure. The title, short body, reference and
    ''' audio assertions below depend on exactly this content, so a change here means changing them
    ''' too.
    ''' </summary>
    Friend Const FEED As String =
        "<?xml version=""1.0""?><rss version=""2.0""><channel><title>Local news</title><link>http://127.0.0.1/</link><description>d</description>" &
        "<item><title>Bridge reopens</title><description>&lt;p&gt;The bridge &lt;b&gt;reopened&lt;/b&gt; today.&lt;/p&gt;</description><guid>story-1</guid><pubDate>Mon, 14 Dec 2026 09:00:00 GMT</pubDate>" &
        "<enclosure url=""http://127.0.0.1/audio/bridge.mp3"" type=""audio/mpeg"" length=""1"" /></item>" &
        "<item><title>Council meets</title><description>Budget talks.</description><guid>story-2</guid><pubDate>Mon, 14 Dec 2026 10:00:00 GMT</pubDate></item>" &
        "</channel></rss>"

    ''' <summary>
    ''' Builds a bare NewsSource whose news database gets Nothing in place of a connection and only
    ''' a news folder, so capture can run without SQL Server. Part009RulesTests reuses it as well.
    ''' InitHtmlHelper is called on every build, so each test has it set up whatever order the tests
    ''' run in.
    ''' </summary>
    Friend Shared Function NewSource(newsFolder As String) As NewsSource
        NewsDbCoreShared.InitHtmlHelper()
        Dim source As New NewsSource With {.Name = "Test source"}
        source.NewsDatabase = New Database.NewsDatabase(Nothing, New SharedSettings.FileLocationsClass With {.News = newsFolder})
        Return source
    End Function

    ''' <summary>
    ''' Reads one feed, given as a file path or a URL, through the steps a source takes. It creates
    ''' the RSS text source, registers the feed, attaches it as the source's text configuration,
    ''' initialises it and fetches the new stories. AutoAssignAudio is switched on, and the first
    ''' test then expects the enclosure among the story's AudioFiles.
    ''' </summary>
    Private Shared Async Function ReadRssAsync(feedUri As String, newsFolder As String) As Task(Of List(Of NewStoryInfo))
        Dim source = NewSource(newsFolder)
        source.Configuration.AutoAssignAudio = True
        ' Create returns the base text-source type. The DirectCast reaches RssFeeds and throws
        ' InvalidCastException if the factory hands back some other type.
        Dim rss = DirectCast(NewsSourceTextBase.Create(NewsSourceTextBase.TextSourceTypeEnum.RssFeed), TextSourceRss)
        rss.RssFeeds.Add(New TwitterRssInfo With {.SourceUri = feedUri})
        source.Configuration.TextConfiguration = rss
        ' Initialisation comes before the first read, and every test in this class keeps that
        ' order.
        Await rss.InitialiseAsync(source)
        Return Await rss.GetNewStoriesAsync(source, CancellationToken.None)
    End Function

    ''' <summary>
    ''' A new folder under the temp path, named with a GUID in "N" form (32 hex digits, no dashes),
    ''' so tests running side by side never share files. Nothing here deletes it afterwards.
    ''' </summary>
    Private Shared Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "part009-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Answers one request, on 127.0.0.1 at a free port, with the body as the content type: the server's address and the task that ends once it has answered.</summary>
    Private Shared Function ServeOnce(listener As HttpListener, body As String, contentType As String) As (Prefix As String, Served As Task)
        ' HttpListener only accepts a prefix that ends in "/", so the trailing slash is required.
        Dim prefix = $"http://127.0.0.1:{FreePort()}/"
        listener.Prefixes.Add(prefix)
        listener.Start()
        ' GetContext blocks until a request arrives, so it runs on the thread pool while the
        ' caller makes the request. The task handles a single request and then ends.
        Dim served = Task.Run(Sub()
                                  Dim context = listener.GetContext()
                                  Dim bytes = Text.Encoding.UTF8.GetBytes(body)
                                  context.Response.ContentType = contentType
                                  context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                  ' Closing the response sends it and ends it, so the client's
                                  ' read can complete.
                                  context.Response.Close()
                              End Sub)
        Return (prefix, served)
    End Function

    ''' <summary>
    ''' The feed file's own path serves as the feed URI. Stories come back in feed order. BodyShort
    ''' has the escaped tags decoded and stripped, the guid becomes ExternalReference, the enclosure
    ''' URL becomes the remote audio location, and SourceItem is the feed path.
    ''' </summary>
    <Fact>
    Public Async Function RssSourceReadsTheStoriesOfAFeedFileOldestFirst() As Task
        Dim folder = TempFolder()
        Dim feedFile = Path.Combine(folder, "feed.xml")
        File.WriteAllText(feedFile, FEED)

        Dim stories = Await ReadRssAsync(feedFile, folder)

        Assert.Equal({"Bridge reopens", "Council meets"}, stories.Select(Function(s) s.StoryObject.Title))
        Dim first = stories(0)
        Assert.Equal("The bridge reopened today.", first.StoryObject.BodyShort)
        Assert.Equal("story-1", first.StoryObject.ExternalReference)
        Assert.Equal({"http://127.0.0.1/audio/bridge.mp3"}, first.AudioFiles.Select(Function(a) a.RemoteLocation))
        Assert.Equal(feedFile, first.SourceItem)
    End Function

    <Fact>
    Public Async Function RssSourceReadsAFeedFromAnHttpServer() As Task
        ' Using disposes the listener when the test ends, freeing the port even when an assertion
        ' fails.
        Using listener As New HttpListener
            Dim server = ServeOnce(listener, FEED, "application/rss+xml")

            ' The path after the prefix is arbitrary, because the listener answers any path under
            ' its prefix with the feed.
            Dim stories = Await ReadRssAsync(server.Prefix & "news/feed.xml", TempFolder())

            ' Awaiting Served shows the server really did get and answer the request, and rethrows
            ' any exception from the handler.
            Await server.Served
            Assert.Equal(2, stories.Count)
            ' SourceItem holds the full feed URL that was read, not just the server's prefix.
            Assert.Equal(server.Prefix & "news/feed.xml", stories(1).SourceItem)
            Assert.Equal("Council meets", stories(1).StoryObject.Title)
        End Using
    End Function

    <Fact>
    Public Async Function LdrsSourceReadsATextStoryFromTheServiceAsAStory() As Task
        Using listener As New HttpListener
            ' One text item in the service's JSON. The test expects its body_text as the Body and
            ' the item typed as a Story.
            Dim server = ServeOnce(listener, "{""total"":1,""limit"":10,""item"":[{""id"":""ldrs-1"",""uri"":""http://127.0.0.1/ldrs-1"",""type"":""text"",""headline"":""Council meets"",""body_text"":""Budget talks."",""versioncreated"":""2026-12-14T10:00:00Z""}]}", "application/json")
            Dim source = NewSource(TempFolder())
            ' BasePath points the LDRS source at the local server, with "items" appended straight
            ' after the prefix's trailing slash.
            source.Configuration.BasePath = server.Prefix & "items"
            ' No cast is needed here, since only the base type's members are used.
            Dim ldrs = NewsSourceTextBase.Create(NewsSourceTextBase.TextSourceTypeEnum.LDRS)
            source.Configuration.TextConfiguration = ldrs
            Await ldrs.InitialiseAsync(source)

            ' Single also checks the count: it throws if the answer gave no story or more than
            ' one.
            Dim story = (Await ldrs.GetNewStoriesAsync(source, CancellationToken.None)).Single.StoryObject

            Await server.Served
            Assert.Equal("Budget talks.", story.Body)
            Assert.Equal(News.Enums.NewsItemTypeEnum.Story, story.ItemType)
        End Using
    End Function

    ''' <summary>
    ''' An RSS item without guid or title falls back to its link as ExternalReference and keeps its
    ''' description as Body. An Atom entry's summary becomes BodyShort and its content becomes Body,
    ''' through the same RSS text source.
    ''' </summary>
    <Fact>
    Public Async Function RssSourceReadsAnItemWithNoGuidOrTitleAndAnAtomEntrysBodyFromItsContent() As Task
        Dim folder = TempFolder()
        Dim rssFile = Path.Combine(folder, "feed.xml")
        File.WriteAllText(rssFile, "<?xml version=""1.0""?><rss version=""2.0""><channel><title>Local news</title><link>http://127.0.0.1/</link><description>d</description>" &
            "<item><link>http://127.0.0.1/news/3</link><description>Roads reopen.</description><pubDate>Mon, 14 Dec 2026 11:00:00 GMT</pubDate></item></channel></rss>")
        Dim atomFile = Path.Combine(folder, "feed.atom")
        File.WriteAllText(atomFile, "<feed xmlns=""http://www.w3.org/2005/Atom""><title>Local news</title><id>urn:feed</id><updated>2026-12-14T12:00:00Z</updated>" &
            "<entry><id>urn:story-4</id><title>Ferry</title><updated>2026-12-14T12:00:00Z</updated><summary>Ferry back.</summary><content type=""text"">The ferry is back in service.</content></entry></feed>")

        ' Each call builds its own source, so the two reads share only the folder.
        Dim rssStory = (Await ReadRssAsync(rssFile, folder)).Single.StoryObject
        Dim atomStory = (Await ReadRssAsync(atomFile, folder)).Single.StoryObject

        Assert.Equal("http://127.0.0.1/news/3", rssStory.ExternalReference)
        Assert.Equal("Roads reopen.", rssStory.Body)
        Assert.Equal("Ferry back.", atomStory.BodyShort)
        Assert.Equal("The ferry is back in service.", atomStory.Body)
    End Function

    <Fact>
    Public Async Function RssSourceSkipsStoriesOnTheProcessedList() As Task
        Dim folder = TempFolder()
        Dim feedFile = Path.Combine(folder, "feed.xml")
        File.WriteAllText(feedFile, FEED)
        Dim source = NewSource(folder)
        Dim rss = DirectCast(NewsSourceTextBase.Create(NewsSourceTextBase.TextSourceTypeEnum.RssFeed), TextSourceRss)
        rss.RssFeeds.Add(New TwitterRssInfo With {.SourceUri = feedFile})
        source.Configuration.TextConfiguration = rss
        Await rss.InitialiseAsync(source)
        Dim firstRead = Await rss.GetNewStoriesAsync(source, CancellationToken.None)
        ' The list file does not exist yet in the fresh folder. The final assertion shows that
        ' adding a reference writes it, as a single line holding that reference.
        source.Configuration.LoadProcessedStoryList(Path.Combine(folder, "test.dsl"))
        source.Configuration.AddStoryToProcessedList(firstRead(0).UniqueReference)

        Dim secondRead = Await rss.GetNewStoriesAsync(source, CancellationToken.None)

        Assert.Equal({"Council meets"}, secondRead.Select(Function(s) s.StoryObject.Title))
        Assert.Equal({firstRead(0).UniqueReference}, File.ReadAllLines(Path.Combine(folder, "test.dsl")))
    End Function

    ''' <summary>
    ''' Story files are matched by the NEWS prefix and .txt suffix, in the folder and its
    ''' subfolders, except the excluded "old". So NEWS1 and NEWS2 are read, while NEWS3 and
    ''' notes.txt are not. The body runs from the line break to the character coded {02}, which the
    ''' files write as ChrW(2), so NEWS2's trailing "END" falls outside it.
    ''' </summary>
    <Fact>
    Public Async Function FolderSourceConfiguredFromItsSavedFileReadsTheMatchingStoryFiles() As Task
        Dim folder = TempFolder()
        Dim wire = Path.Combine(folder, "wire")
        Directory.CreateDirectory(Path.Combine(wire, "today"))
        Directory.CreateDirectory(Path.Combine(wire, "old"))
        File.WriteAllText(Path.Combine(wire, "NEWS1.txt"), "HEAD: Floods" & vbCrLf & "Rivers rose overnight." & ChrW(2))
        File.WriteAllText(Path.Combine(wire, "today", "NEWS2.txt"), "HEAD: Roads" & vbCrLf & "Two roads closed." & ChrW(2) & "END")
        File.WriteAllText(Path.Combine(wire, "old", "NEWS3.txt"), "HEAD: Old")
        File.WriteAllText(Path.Combine(wire, "notes.txt"), "not a story")
        Dim configFile = Path.Combine(folder, "wire.cfg")
        File.WriteAllText(configFile,
            "<newsSource><configuration><title>Wire</title><basePath>" & folder & "</basePath></configuration>" &
            "<textSource type=""Folder""><subPath>wire</subPath><fileName><prefix>NEWS</prefix><suffix>.txt</suffix></fileName>" &
            "<excludeFolder>old</excludeFolder><field type=""Title""><prefix>HEAD: </prefix><suffix>{0D}{0A}</suffix></field>" &
            "<field type=""Body""><prefix>{0D}{0A}</prefix><suffix>{02}</suffix></field></textSource></newsSource>")
        Dim source = NewSource(folder)
        ' Read, Save and Read again. The assertion on the saved XML shows Save writes the control
        ' characters back as braced codes, and the second Read must still produce working fields.
        source.Configuration.Read(configFile)
        source.Configuration.Save(configFile)
        source.Configuration.Read(configFile)
        Assert.Equal({"HEAD: |{0D}{0A}", "{0D}{0A}|{02}"}, XDocument.Load(configFile).Descendants("field").Select(Function(f) f.Element("prefix").Value & "|" & f.Element("suffix").Value))
        ' The fields are taken in file order, so fields(0) is the title field and fields(1) the
        ' body field.
        Dim fields = source.Configuration.TextConfiguration.TextFields.Select(Function(f) f.Field).ToList
        Await source.Configuration.TextConfiguration.InitialiseAsync(source)

        ' Folder stories come back as raw StoryText. The test pulls the title and body out itself
        ' with the configured fields.
        Dim stories = Await source.Configuration.TextConfiguration.GetNewStoriesAsync(source, CancellationToken.None)

        ' ExternalReference is the bare file name, not its path. The sort keeps the check from
        ' depending on folder enumeration order.
        Assert.Equal({"NEWS1.txt", "NEWS2.txt"}, stories.Select(Function(s) s.ExternalReference).OrderBy(Function(n) n))
        Assert.All(stories, Sub(s) Assert.Equal(NewStoryInfo.NewStoryTypeEnum.StoryText, s.Type))
        Assert.Equal({"Floods", "Roads"}, stories.Select(Function(s) fields(0).GetField(s.StoryText, "")).OrderBy(Function(t) t))
        Assert.Equal({"Rivers rose overnight.", "Two roads closed."}, stories.Select(Function(s) fields(1).GetField(s.StoryText, "")).OrderBy(Function(t) t))
    End Function

    ''' <summary>
    ''' InitialiseSource finds the processed list at Sources\wire.dsl under the news folder, named
    ''' after ConfigurationFile. It also attaches the source to its text source, sets the status to
    ''' Active, returns True and logs a line naming the source.
    ''' </summary>
    <Fact>
    Public Async Function InitialiseSourceLoadsTheProcessedListStartsTheTextSourceAndGoesActive() As Task
        Dim folder = TempFolder()
        Directory.CreateDirectory(Path.Combine(folder, "Sources"))
        File.WriteAllLines(Path.Combine(folder, "Sources", "wire.dsl"), {"12:seen-before"})
        Dim source = NewSource(folder)
        source.ConfigurationFile = "wire.cfg"
        Dim files = NewsSourceTextBase.Create(NewsSourceTextBase.TextSourceTypeEnum.Folder)
        source.Configuration.TextConfiguration = files
        Dim log As New List(Of String)
        AddHandler source.LogItemAdded, Sub(s, item) log.Add(item.Text)

        Dim started = source.InitialiseSource(Path.Combine(folder, "Logs"))
        ' The status is captured before ShutdownSourceAsync, so the assertion sees the state
        ' InitialiseSource left.
        Dim status = source.Status
        Await source.ShutdownSourceAsync()

        Assert.True(started)
        Assert.Equal(NewsSource.StatusEnum.Active, status)
        ' Initialising hands the text source this same NewsSource instance, not a copy.
        Assert.Same(source, files.Source)
        Assert.True(source.Configuration.AlreadyProcessedStory("12:seen-before"))
        Assert.False(source.Configuration.AlreadyProcessedStory("13:new"))
        Assert.Contains(log, Function(line) line.Contains("Test source"))
    End Function

End Class
