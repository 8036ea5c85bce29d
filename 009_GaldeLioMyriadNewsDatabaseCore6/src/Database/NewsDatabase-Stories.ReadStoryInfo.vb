Imports GaldeLio.Common.Logging
Imports GaldeLio.MyriadDatabaseCore6.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.Tables
Imports System.Data.SqlClient

Namespace Database

Partial Public Class NewsDatabase
    Implements INewsDatabase

#Region " Public Methods "

    ''' <summary>
    ''' use_storytbl
    ''' Reads and assembles information on the story corresponding to the reference given.
    ''' </summary>
    ''' <param name="reference">The unique ID of the story.</param>
    ''' <returns>A StoryInfo record if successful.</returns>
    ''' <remarks>
    ''' Used:
    ''' NewslistStoryControl.ShowByStoryId
    ''' NewsStoriesPanel.LoadSavedStory
    ''' </remarks>
    Public Async Function ReadStoryInfoAsync(reference As Integer) As Task(Of StoryInfo) Implements INewsDatabase.ReadStoryInfoAsync

        ___BRDebug.EnterMethod2(DebugMode.News, $"Reference: {reference}")

        ' Zero and negative IDs are refused before any database call, each with a matching exit
        ' log entry.
        If reference <= 0 Then
            ___BRDebug.ExitMethod2(DebugMode.News, "Story ID not valid")
            Return Nothing
        End If


        ' Guid.Empty marks the GUID as unused, so the lookup goes by ID alone; a valid ID is
        ' always above zero here.
        Dim storyInfo = Await ReadStoryInfoAsync(reference, Guid.Empty)

        ___BRDebug.ExitMethod2(DebugMode.News, "")
        Return storyInfo

    End Function

    ''' <summary>
    ''' use_storytbl
    ''' Reads and assembles information on the story corresponding to the GUID given.
    ''' </summary>
    ''' <param name="guid">The GUID of the story.</param>
    ''' <returns>A StoryInfo record if successful.</returns>
    ''' <remarks>
    ''' Used:
    ''' GuidWatcher.TaskExtractMetadata
    ''' </remarks>
    Public Async Function ReadStoryInfoAsync(guid As Guid) As Task(Of StoryInfo) Implements INewsDatabase.ReadStoryInfoAsync

        ___BRDebug.EnterMethod2(DebugMode.News, $"guid: {guid}")

        ' An empty GUID is refused with Nothing, as it is the "no GUID" marker.
        If guid = Guid.Empty Then
            ___BRDebug.ExitMethod2(DebugMode.News, "Story GUID not valid")
            Return Nothing
        End If

        ' Zero marks the ID as unused, so the lookup goes by GUID; this cannot clash with a real
        ' ID, since the ID overload rejects zero.
        Dim storyInfo = Await ReadStoryInfoAsync(0, guid)

        ___BRDebug.ExitMethod2(DebugMode.News, "")
        Return storyInfo

    End Function

#End Region

End Class

End Namespace
