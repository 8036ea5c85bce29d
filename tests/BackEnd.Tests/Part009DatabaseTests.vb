Imports System.IO
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad4
Imports Xunit

''' <summary>
''' Part 009's news database jobs that need no SQL Server: the category icon export that part 005
''' runs at start, and the checks part 005's hub reaches through INewsDatabase before any SQL.
''' (Opening, reading and writing a news database need SQL Server.)
''' </summary>
Public Class Part009DatabaseTests

    <Fact>
    Public Async Function CategoryIconExportCopiesTheElevenIconsIntoANewFolderAndKeepsExistingOnes() As Task
        Dim folder = Path.Combine(Path.GetTempPath(), "part009-icons-" & Guid.NewGuid.ToString("N"), "Icons")
        Await MyriadNewsDatabase4.CopyNewsCategoryIconsTo(folder)

        Dim names = Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray
        Assert.Equal({"cd.png", "clipboard.png", "clipboardclock.png", "download.png", "filing.png", "irn.png", "page.png", "rss.png", "sky.png", "twitter.png", "waveform.png"}, names)
        Assert.All(names, Sub(n) Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, File.ReadAllBytes(Path.Combine(folder, n)).Take(4).ToArray))

        File.WriteAllText(Path.Combine(folder, "rss.png"), "own icon")
        Await MyriadNewsDatabase4.CopyNewsCategoryIconsTo(folder)
        Assert.Equal("own icon", File.ReadAllText(Path.Combine(folder, "rss.png")))
    End Function

    <Fact>
    Public Async Function StoryImageDeleteThroughINewsDatabaseRefusesAMissingStoryOrFileOnEitherDatabase() As Task
        Dim locations As New SharedSettings.FileLocationsClass With {.News = Path.GetTempPath()}
        For Each db In New INewsDatabase() {New NewsDatabase(Nothing, locations), New MyriadNewsDatabase4(locations)}
            Dim noStory = Await db.DeleteStoryImageAttachmentAsync(0, "photo.jpg")
            Dim noFile = Await db.DeleteStoryImageAttachmentAsync(42, " ")

            Assert.False(noStory.Result)
            Assert.Equal("storyReference", Assert.IsType(Of ArgumentException)(noStory.Exception).Message)
            Assert.False(noFile.Result)
            Assert.Equal("filename", Assert.IsType(Of ArgumentException)(noFile.Exception).Message)
        Next
    End Function

End Class
