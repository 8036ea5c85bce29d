Imports System.Threading
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources

''' <summary>
''' Reads the stories of an RSS feed (a file or an http URL; default: sample-feed.xml beside the
''' program) the way a news capture source does, and prints each story's time, title and text.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim feed = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-feed.xml"))

        NewsDbCoreShared.InitHtmlHelper()
        Dim source As New NewsSource With {.Name = "Example RSS source"}
        source.NewsDatabase = New Database.NewsDatabase(Nothing, New SharedSettings.FileLocationsClass With {.News = IO.Path.GetTempPath()})
        source.Configuration.AutoAssignAudio = True
        Dim rss = DirectCast(NewsSourceTextBase.Create(NewsSourceTextBase.TextSourceTypeEnum.RssFeed), TextSourceRss)
        rss.RssFeeds.Add(New TwitterRssInfo With {.SourceUri = feed})
        source.Configuration.TextConfiguration = rss

        rss.InitialiseAsync(source).Wait()
        Dim stories = rss.GetNewStoriesAsync(source, CancellationToken.None).Result

        For Each item In stories
            Dim story = item.StoryObject
            Console.WriteLine($"{story.CreatedDateUtc:yyyy-MM-dd HH:mm} UTC  {story.Title}")
            Console.WriteLine($"    {story.BodyShort}")
            For Each audio In item.AudioFiles
                Console.WriteLine($"    audio: {audio.RemoteLocation}")
            Next
        Next
        Console.WriteLine($"{stories.Count} stories from {feed}")
        Return 0
    End Function

End Module
