' Runs one polling pass for a news source. It fetches candidate stories from the configured text
' source, turns story links into text, and hands each unseen story to ProcessStoryAsync. It then
' records processed references and updates the per-feed last references. A fresh
' CancellationTokenSource per pass lets every stage stop early. CheckingInProgress and
' _CanStopEvent mark the pass as busy, so an overlapping call returns at once. After the work,
' whether it completed, was cancelled or failed, temp files are deleted and the last-checked time
' and last processed story are written to the database.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Libraries.Media
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Libraries
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture.Sources.Text
Imports Newtonsoft.Json.Linq

Namespace Sources

    Partial Public Class NewsSource

#Region "ICheckForNewStories"
        ''' <summary>
        ''' Validate if new stories are available
        ''' </summary>
        ''' <returns>True if new stories were found, false otherwise</returns>
        Private Async Function CheckForNewStoriesAsync() As Task(Of Boolean)

            ___BRDebug.EnterMethod2(DebugMode.Verbose, "")

            ' Without configuration nothing can be fetched, so this returns False before touching
            ' the busy flag, the event or the token source.
            If Configuration Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "No Settings")
                Return False
            End If

            ' Re-entry guard: a second call during a pass returns False and leaves the running
            ' pass's flag and event alone.
            If CheckingInProgress Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Already checking")
                Return False
            End If

            ' The event is reset before the flag is raised, so it stays unsignalled for the whole
            ' pass and is set again only as the method's last step.
            _CanStopEvent.Reset()
            CheckingInProgress = True
            TimeToNextCheck = Localisation.My.Resources.GeneralResources.NowText

            ' The token source left from the previous pass is disposed and replaced, so a
            ' cancellation from an earlier pass does not carry into this one.
            CheckForNewStoriesCts?.Dispose()
            CheckForNewStoriesCts = New CancellationTokenSource

            ' These describe the last story processed successfully in this pass. They stay Nothing
            ' when none succeeds and are still passed to WriteNewsSourceLastCheckedAsync.
            Dim MarkTime As DateTime?
            Dim StoryGUID As Guid?
            Dim StoryReference As Integer?

            Try

                Dim Media As eMedia = NewsDatabase.MyriadDatabase.Media

                Dim TextConfig As NewsSourceTextBase = Configuration.TextConfiguration
                ' If the FTP client cannot be made ready, Exit Try skips all fetching. The cleanup
                ' and last-checked write after the Try still run.
                If Configuration.RequiresFtp Then
                    If Not Await EnsureFtpClientAsync() Then
                        Exit Try
                    End If
                End If

                Progress.MultiLineCaption = Nothing

                Dim NewStories As New List(Of NewStoryInfo)
                ' Each listed source type calls the same GetNewStoriesAsync. Any other type leaves
                ' NewStories empty, so the loop below does nothing.
                If TextConfig IsNot Nothing Then
                    Select Case Configuration.TextConfigurationType
                        Case NewsSourceTextBase.TextSourceTypeEnum.Folder ' Script is picked up from desktop, some sites output text files
                            NewStories = Await TextConfig.GetNewStoriesAsync(Me, CheckForNewStoriesCts.Token)

                        Case NewsSourceTextBase.TextSourceTypeEnum.Ftp          ' Script is uploaded to our FTP site
                            NewStories = Await TextConfig.GetNewStoriesAsync(Me, CheckForNewStoriesCts.Token)

                        Case NewsSourceTextBase.TextSourceTypeEnum.RssFeed      ' RSS feeds works differently to all others, Can have multiple sources (each line in config). Each with a lastreference
                            NewStories = Await TextConfig.GetNewStoriesAsync(Me, CheckForNewStoriesCts.Token)

                        Case NewsSourceTextBase.TextSourceTypeEnum.PAMediaUk    ' PA Media feeds work differently to all others, Can have multiple sources (each line in config). Each with a lastreference
                            NewStories = Await TextConfig.GetNewStoriesAsync(Me, CheckForNewStoriesCts.Token)

                        Case NewsSourceTextBase.TextSourceTypeEnum.LDRS         ' LDRS works differently to all others, Can have multiple sources (each line in config). Each with a lastreference
                            NewStories = Await TextConfig.GetNewStoriesAsync(Me, CheckForNewStoriesCts.Token)

                    End Select
                End If

                If CheckForNewStoriesCts.IsCancellationRequested Then Exit Try

                Progress.MultiLineCaption = My.Resources.NewsResources.ProcessingNewStoriesText

                Dim ProcessedItemsCount As Integer = 0

                For Each StoryInfo As NewStoryInfo In NewStories

                    If CheckForNewStoriesCts.IsCancellationRequested Then Exit For

                    Try

                        ' Stories whose fetch failed are logged, preferring the inner exception's
                        ' message, and skipped. Continue For still passes through Finally, so the
                        ' count and progress advance.
                        If StoryInfo.ExceptionObject IsNot Nothing Then
                            ___BRDebug.AppendException2(StoryInfo.ExceptionObject)
                            AddToLog(String.Format(My.Resources.NewsResources.ErrorRetrievingStoryValueErrorText, StoryInfo.UniqueReference, If(StoryInfo.ExceptionObject.InnerException?.Message, StoryInfo.ExceptionObject.Message)))
                            Continue For
                        End If

                        ' ProcessedItemsCount counts stories handled before this one, so the first
                        ' of five shows 0 of 5.
                        Progress.MultiLineCaption = String.Format(My.Resources.NewsResources.ProcessingStoriesValueOfCountText, ProcessedItemsCount, NewStories.Count)

                        ' Duplicate filter: references already recorded by AddStoryToProcessedList
                        ' in this or an earlier pass are skipped, though they still count toward
                        ' progress.
                        If Configuration.AlreadyProcessedStory(StoryInfo.UniqueReference) Then
                            Continue For
                        End If

                        ' Links are downloaded through the FTP client using the source item with
                        ' the host name removed. The stream is rewound because writing leaves its
                        ' position at the end. On failure the type stays StoryLink and the
                        ' exception is stored on the story before ProcessStoryAsync sees it.
                        If StoryInfo.Type = NewStoryInfo.NewStoryTypeEnum.StoryLink Then
                            Try
                                Using XmlStream As New MemoryStream
                                    Await _FtpClient.DownloadStream(XmlStream, StoryInfo.SourceItem.Replace(FtpClient.Host, ""), 0, Nothing, CheckForNewStoriesCts.Token, 0)
                                    XmlStream.Seek(0, SeekOrigin.Begin)
                                    Using XmlReader As New StreamReader(XmlStream)
                                        StoryInfo.StoryText = Await XmlReader.ReadToEndAsync()
                                    End Using
                                    StoryInfo.Type = NewStoryInfo.NewStoryTypeEnum.StoryText
                                End Using

                            Catch Ex As Exception
                                StoryInfo.ExceptionObject = Ex
                            End Try

                            If CheckForNewStoriesCts.IsCancellationRequested Then Exit For

                        End If

                        ' Only a successful ProcessStoryAsync updates the mark time, GUID and
                        ' reference, so after the loop they belong to the last story that
                        ' succeeded.
                        If Await ProcessStoryAsync(StoryInfo) Then

                            MarkTime = DateTime.UtcNow

                            StoryGUID = DirectCast(StoryInfo.StoryObject, StoryInfo).GUID
                            StoryReference = StoryInfo.StoryObject.Reference

                            ' For RSS, every feed whose SourceUri equals this story's source item
                            ' takes the story reference as its LastValue; these values are written
                            ' to the database after the loop.
                            Select Case Configuration.TextConfigurationType
                                Case NewsSourceTextBase.TextSourceTypeEnum.RssFeed
                                    Dim RssConfig As TextSourceRss = DirectCast(Configuration.TextConfiguration, TextSourceRss)
                                    For Each RssFeed As Capture.TwitterRssInfo In RssConfig.RssFeeds
                                        If RssFeed.SourceUri = StoryInfo.SourceItem Then
                                            RssFeed.LastValue = StoryInfo.StoryObject.Reference
                                        End If
                                    Next
                            End Select

                            Configuration.AddStoryToProcessedList(StoryInfo.UniqueReference)

                            ' The source item is deleted only after the story was processed and
                            ' recorded, so a failed story keeps its source.
                            If Configuration.TextConfiguration.DeleteAfterImport Then
                                Await TextConfig.DeleteSourceItemAsync(StoryInfo.SourceItem)
                            End If
                        End If

                    Catch Ex As Exception
                        AddToLog(String.Format(My.Resources.NewsResources.ErrorProcessingStoryValueErrorText, StoryInfo.UniqueReference, Ex.Message))
                    Finally
                        ' Finally runs for skipped, failed and processed stories alike. With four
                        ' stories, the third gives 3 / 4 * 100 = 75, and the last gives 100.
                        ProcessedItemsCount += 1
                        Progress.CurrentActionProgress = (CDbl(ProcessedItemsCount) / CDbl(NewStories.Count)) * 100
                    End Try
                Next

                ' A cancelled pass skips the audio check and the RSS last-value write, but still
                ' runs the cleanup below.
                If CheckForNewStoriesCts.Token.IsCancellationRequested Then Exit Try

                If Configuration.AudioConfigurationType = NewsSourceAudioBase.AudioSourceTypeEnum.AudioFiles Then
                    ___BRDebug.Append2(DebugMode.Verbose, Localisation.My.Resources.GeneralResources.CheckingForAudioFilesEllipsisText)
                    Await GetNewAudioFilesAsync()
                End If

                ' The inner Select repeats the RSS test, so its branch is always taken here. It
                ' copies the feeds, with any LastValue updated above, for writing to the database.
                If Configuration.TextConfigurationType = NewsSourceTextBase.TextSourceTypeEnum.RssFeed Then
                    Dim TwitterList As New List(Of Capture.TwitterRssInfo)
                    Select Case Configuration.TextConfigurationType
                        Case NewsSourceTextBase.TextSourceTypeEnum.RssFeed
                            Dim RssConfig As TextSourceRss = DirectCast(Configuration.TextConfiguration, TextSourceRss)
                            TwitterList.AddRange(RssConfig.RssFeeds)
                    End Select
                    Await NewsDatabase.WriteTwitterRssLastUpdatesAsync(TwitterList)
                End If
            Catch oEx As OperationCanceledException
            Catch Ex As Exception
                ' Cancellation is swallowed silently by the preceding Catch. Any other failure is
                ' logged and traced, and execution continues to the cleanup.
                AddToLog(String.Format(My.Resources.NewsResources.CheckingForNewStoriesErrorText, Ex.Message))
                ___BRDebug.AppendException2(Ex)
            End Try

            ' From here on every path that passed the guards runs, whether the pass completed,
            ' exited early or threw.
            DeleteTempFiles()
            LastCheckedDateUtc = DateTime.UtcNow
            ' The story values may still be Nothing when no story succeeded in this pass.
            Await NewsDatabase.WriteNewsSourceLastCheckedAsync(Me, MarkTime, StoryReference, StoryGUID, True)

            ' The flag is cleared before the event is set, so anything released by the event sees
            ' the pass as finished. True is returned on every path that got past the guards.
            CheckingInProgress = False
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "")

            _CanStopEvent.Set()
            Return True

        End Function

#End Region

    End Class

End Namespace
