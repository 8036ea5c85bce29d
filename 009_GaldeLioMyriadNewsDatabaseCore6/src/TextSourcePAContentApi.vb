Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.PaMediaUk
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources

''' <summary>
''' Polls the PA Media (UK) service, lists the stories issued since the last poll, then fetches
''' each unprocessed story in full and turns it into a newsroom story.
''' </summary>
Public Class TextSourcePAContentApi
    Inherits NewsSourceTextBase
    Implements IHttpApiCallback

    Private _PaNewsNinja As PANewsNinja
    ''' <summary>
    ''' Starts 12 hours back. After an uncancelled listing that returns without error, and every
    ''' listed story was fetched or already processed, it moves to the poll start minus 30 minutes.
    ''' </summary>
    Private _LastPAPollUtc As DateTime


#Region "IHttpApiCallback"
    Public Sub OnApiRequestError(statusCode As Net.HttpStatusCode, content As String) Implements IHttpApiCallback.OnApiRequestError
        ___BRDebug.Append(DebugMode.Debug, $"PA UK API Error: {statusCode} - {content}")
        ' The raw response body goes to the source log so the failure shows to users, not only
        ' in debug output.
        Me.Source.AddToLog(content)
    End Sub
#End Region

    Public Overrides Async Function InitialiseAsync(source As Sources.NewsSource) As Task
        ___BRDebug.EnterMethod(DebugMode.Debug, $"Source: {source.Name}")

        Me.Source = source

        ' Initialize to ensure we backfill at least 12 hours
        _LastPAPollUtc = DateTime.UtcNow - TimeSpan.FromHours(12)

        Await Task.CompletedTask
        ___BRDebug.ExitMethod(DebugMode.Debug)
    End Function

    Friend Overrides Async Function GetNewStoriesAsync(source As Sources.NewsSource, ct As Threading.CancellationToken) As Task(Of List(Of NewStoryInfo))
        ' Throwing here ends the poll before the minimum wait starts.
        If Not My.Computer.Network.IsAvailable Then Throw New IO.IOException("There is no network connectivity.")

        Me.Source.Progress.MultiLineCaption = $"Checking PA Media (UK)..."
        Me.Source.Progress.CurrentActionProgress = 0

        Dim lNewStories As New List(Of NewStoryInfo)

        ' Create the wait task for fuckwit rate limiting
        Dim lWaitTask = Task.Run(Function() Task.Delay(1500))

        If _PaNewsNinja Is Nothing Then
            _PaNewsNinja = New PANewsNinja(Me.Source.Configuration.BasePath, Me)
        End If

        Dim lPreviousPoll = _LastPAPollUtc

        Try
            ' Get time to use for last polled, but don't yet set it (if we get 0 next time the service restarts then we re-download alot of news, with rate limiting of 90 downloads every 15 minutes we don't really want to do that)
            Dim lNewLastPaPoll = DateTime.UtcNow

            ' If this throws, the outer handler logs it and _LastPAPollUtc stays put, so the
            ' next poll asks for the same window again.
            Dim lResponse = Await _PaNewsNinja.GetPartialStoriesAsync(_LastPAPollUtc, ct)

            For lIdx = 0 To lResponse.Items.Count - 1
                If ct.IsCancellationRequested Then Exit For

                Dim lNewsStory = lResponse.Items(lIdx)

                ' Uri plus Issued time makes a reissued story with a new Issued time count as
                ' new. The same issue seen twice is skipped.
                Dim lUniqueRef = $"{lNewsStory.Uri}:{lNewsStory.Issued}"

                Dim lNewStory As New NewStoryInfo With {
                    .Type = NewStoryInfo.NewStoryTypeEnum.StoryObject,
                    .ExternalReference = lNewsStory.Uri,
                    .SourceItem = lNewsStory.Links.FirstOrDefault(Function(l) l.Rel = "self")?.Href,
                    .UniqueReference = lUniqueRef,
                    .Title = lNewsStory.Headline
                    }

                lNewStories.Add(lNewStory)
            Next

            ' If the above came back without error then we are all good with our handling of fuckwit rate limiting and didn't process more than 90 objects
            ' so can be assured that 'lLastPaPolled' is not returing anything else
            _LastPAPollUtc = lNewLastPaPoll - TimeSpan.FromMinutes(30)

            ' The 30-minute overlap above lists recent stories again on the next poll. The
            ' AlreadyProcessedStory check below drops them.
            For idx = 0 To lNewStories.Count - 1
                If ct.IsCancellationRequested Then Exit For

                Dim item = lNewStories(idx)

                If source.Configuration.AlreadyProcessedStory(item.UniqueReference) Then
                    ' Progress is a percentage of the list. For example, idx 5 of 20 gives 25.
                    ' It never reaches 100 in this loop, which is why it is set to 100
                    ' afterwards.
                    Me.Source.Progress.CurrentActionProgress = (idx / lNewStories.Count) * 100
                    Continue For
                End If

                Dim lStory As PANewsStory = Nothing

                source.Progress.MultiLineCaption = $"Checking Story '{item.Title}'..."

                Try
                    lStory = Await _PaNewsNinja.GetFullStoryAsync(item.ExternalReference, item.Title, ct)

                    ' The item stays in the returned list, but without a StoryObject.
                    If lStory Is Nothing Then
                        Me.Source.Progress.CurrentActionProgress = (idx / lNewStories.Count) * 100
                        Continue For
                    End If
                Catch ex As Exception
                    source.AddToLog($"Error downloading full story '{item.Title}': " & ex.Message)
                    ___BRDebug.AppendException(ex)
                    Me.Source.Progress.CurrentActionProgress = (idx / lNewStories.Count) * 100
                    Continue For
                End Try

                ' Translate into new object
                Dim lArticle As New Story With {
                    .Title = lStory.Headline,
                    .Author = lStory.Byline,
                    .Body = If(lStory.BodyText, ""),
                    .ExternalReference = lStory.Uri,
                    .HyperLink = lStory.Links.FirstOrDefault(Function(l) l.Rel = "self")?.Href,
                    .ItemType = NewsItemTypeEnum.Story,
                    .CreatedDateUtc = lStory.VersionCreated,
                    .LastModifiedDateUtc = lStory.Issued,
                    .Notes = lStory.DescriptionNote,
                    .SourceReference = source.Reference
                    }

                If lStory.Urgency IsNot Nothing Then
                    ' The priorities here are actually inverted, but just pretend all is fine ;-)
                    Dim lDatabasePriorities = source.NewsDatabase.DatabaseSettings.StoryPriorities.Count
                    ' Urgency is taken as tenths, scaled to the database's priority count,
                    ' passed through ToRange with 1 and that count, then floored. For example,
                    ' urgency 3 with 5 priorities gives 1.5, floored to 1. With no urgency the
                    ' Priority keeps its default.
                    lArticle.Priority = Math.Floor(ToRange((lStory.Urgency.Value / 10) * lDatabasePriorities, 1, lDatabasePriorities))
                End If

                If lStory.EmbargoedUntil IsNot Nothing Then
                    ' The embargo time is printed as stored and labelled UTC. StartDateUtc is
                    ' also set to it.
                    lArticle.Body = $"----- EMBARGOED UNTIL {lStory.EmbargoedUntil.Value.ToString("dd MMMM yyyy HH:mm")} UTC -----{Environment.NewLine}{Environment.NewLine}{lArticle.Body}"
                    lArticle.StartDateUtc = lStory.EmbargoedUntil.Value
                End If

                ' Use get categories
                Dim lCategoryCodes As New List(Of String)
                If lStory.Subject IsNot Nothing Then
                    ' Each subject adds both its code and its name, so routing can match
                    ' either.
                    For Each lCategory In lStory.Subject
                        ' First add the code
                        lCategoryCodes.Add(lCategory.Code)
                        ' Then add the text representation also, so that if we want to route by a text value it works (PA should have done this anyway, but it's important otherwise we may fail to route by category
                        lCategoryCodes.Add(lCategory.Name)
                    Next

                    source.DoCategoryRouting(lArticle, lCategoryCodes)
                End If

                ' Should have the correct category now
                source.DoPriorityRouting(lArticle, lArticle.Priority)

                source.DoTextOverrides(lArticle)

                If source.NewsDatabase.DatabaseSettings.AllowImages Then
                    ' Check for image
                    If lStory.Type = PANewsStory.ContentTypeEnum.Composite AndAlso lStory.Associations IsNot Nothing Then
                        ' OK go grab this image
                        Dim lBestImage = lStory.Associations?.FeatureImage?.OriginalImage

                        ' Falls back to the first associated image when there is no feature
                        ' image.
                        If lBestImage Is Nothing Then
                            lBestImage = lStory.Associations?.GetFirstImage()?.OriginalImage
                        End If

                        If lBestImage IsNot Nothing Then
                            ' Download the image
                            Dim lDownloadWidth As Integer? = 2048

                            ' Exit For leaves the whole story loop, so this item and all later
                            ' ones get no StoryObject.
                            If ct.IsCancellationRequested Then Exit For

                            Try
                                Dim LImageUrl = _PaNewsNinja.GetImageUrl(lBestImage.Href, lDownloadWidth)
                                ' Save off info for the media module to download when it is ready
                                Dim lNewMediaItem As RemoteAttachment = New RemoteAttachment With {
                                .MimeType = lBestImage.MimeType,
                                .RemoteLocation = LImageUrl,
                                .UniqueReference = lStory.Uri
                            }

                                ' Only the URL is recorded here. The media module downloads
                                ' the image later, keyed by the story Uri.
                                item.Attachments.Add(lNewMediaItem)
                            Catch oce As OperationCanceledException
                                ' ignore, we don't care
                            Catch ex As Exception
                                source.AddToLog($"Error downloading image for story '{lArticle.Title}': {ex.Message}")
                                ___BRDebug.AppendException(ex)
                            End Try
                        End If
                    End If
                End If

                ' Assign the main story object
                item.StoryObject = lArticle

                Me.Source.Progress.CurrentActionProgress = (idx / lNewStories.Count) * 100
            Next
        Catch ex As Exception
            ' The stories collected before the failure are still returned.
            source.AddToLog("Error polling the PA web service: " & ex.Message)
            ___BRDebug.AppendException(ex)
        End Try

        ' Keep the earlier window after a cancellation, or while any listed story is still unfetched,
        ' so it is listed again.
        If ct.IsCancellationRequested OrElse lNewStories.Any(Function(s) s.StoryObject Is Nothing AndAlso Not source.Configuration.AlreadyProcessedStory(s.UniqueReference)) Then
            _LastPAPollUtc = lPreviousPoll
        End If

        Me.Source.Progress.MultiLineCaption = $"Checking PA Media (UK)..."
        Me.Source.Progress.CurrentActionProgress = 100

        ' The delay was started before polling, so this only blocks for whatever is left of
        ' the 1.5 seconds. Error paths also reach this wait.
        lWaitTask.Wait()

        Me.Source.Progress.MultiLineCaption = ""
        Me.Source.Progress.CurrentActionProgress = 0

        Return lNewStories
    End Function
End Class
