' Polls the LDRS News (UK) API as a text news source and turns each returned story into a
' NewStoryInfo carrying a built Story. InitialiseAsync must run first, because it sets Source and
' opens a poll window 48 hours back. Each poll creates the API client if needed, passing itself as
' the error callback. It fetches stories since the window start and skips stories already
' processed. It then applies the source's category, priority and text routing and attaches the
' first image and audio rendition as remote links. A poll that finishes without cancellation moves
' the window to 30 minutes before that poll began.
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News

Public Class TextSourceLDRS
    Inherits Sources.NewsSourceTextBase
    Implements IHttpApiCallback


    ''' <summary>
    ''' Created on the first poll from the source's base path and API key, then reused, so later
    ''' changes to those settings do not reach it.
    ''' </summary>
    Private _LdrsNewsNinja As LDRS.LDRSNewsNinja

    ''' <summary>
    ''' Lower bound of the time window sent to the API. It moves forward only after a poll completes
    ''' without an exception or cancellation.
    ''' </summary>
    Private _LastPollUtc As Date

    Public Sub OnApiRequestError(statusCode As Net.HttpStatusCode, content As String) Implements IHttpApiCallback.OnApiRequestError
        Dim modeFlag As Integer = 5
        ___BRDebug.Append2(modeFlag, $"LDRS News (UK) API Error: {statusCode} - {content}")
        ' Only the response body goes to the source log; the status code appears only in the debug
        ' output.
        Source.AddToLog(content)
    End Sub

    Public Overrides Async Function InitialiseAsync(source As Sources.NewsSource) As Task
        ___BRDebug.EnterMethod2(5, $"Source: {source.Name}")
        Me.Source = source
        ' The first poll looks back 48 hours. AlreadyProcessedStory then filters out stories that
        ' were already imported.
        Me._LastPollUtc = Date.UtcNow - TimeSpan.FromHours(48)
        Await Task.CompletedTask
        ___BRDebug.ExitMethod2(5, "")
    End Function

    Friend Overrides Async Function GetNewStoriesAsync(source As Sources.NewsSource, ct As System.Threading.CancellationToken) As Task(Of System.Collections.Generic.List(Of NewStoryInfo))

        ' Sits outside the Try, so a missing network propagates to the caller instead of being
        ' logged.
        If Not My.Computer.Network.IsAvailable Then Throw New IO.IOException(My.Resources.NewsResources.NoNetworkConnectivityErrorText)

        Me.Source.Progress.MultiLineCaption = String.Format(My.Resources.NewsResources.CheckingValueEllipsisText, "LDRS News (UK)")
        Me.Source.Progress.CurrentActionProgress = 0

        Dim results As New System.Collections.Generic.List(Of NewStoryInfo)

        ' Starts a 1.5-second timer at the start of the poll. The later Wait keeps the finished
        ' state visible until then; for example, a 400 ms poll holds 100% for about 1.1 s, and a
        ' slower poll does not wait.
        Dim delayTask = Task.Run(Function() Task.Delay(1500))

        If Me._LdrsNewsNinja Is Nothing Then
            Me._LdrsNewsNinja = New LDRS.LDRSNewsNinja(Me.Source.Configuration.BasePath, Me, Me.Source.Configuration.TextConfiguration.ApiKey)
        End If

        Try
            ' Captured before the request, so stories published while it runs fall inside the next
            ' window.
            Dim utcNow As Date = Date.UtcNow
            Dim newsPacket = Await Me._LdrsNewsNinja.GetStoriesAsync(Me._LastPollUtc, ct)
            With newsPacket
                For cn = 0 To .Items.Count - 1
                    If ct.IsCancellationRequested Then Exit For
                    Dim story = .Items(cn)
                    Source.Progress.MultiLineCaption = String.Format(My.Resources.NewsResources.CheckingStoryValueEllipsisText, story.Headline)
                    ' Combines the id with the version time, so a revised story is imported again
                    ' and an unchanged repeat is skipped.
                    Dim uniqueId = $"{story.Id}:{story.VersionCreated}"
                    If source.Configuration.AlreadyProcessedStory(uniqueId) Then
                        ' Progress still advances for skipped stories; for example, item 5 of 20
                        ' gives 5 / 20 * 100 = 25.
                        Me.Source.Progress.CurrentActionProgress = cn / .Items.Count * 100
                        Continue For
                    End If
                    Dim newStoryInfo As New NewStoryInfo With {
                        .Type = NewStoryInfo.NewStoryTypeEnum.StoryObject,
                        .ExternalReference = story.Id,
                        .SourceItem = story.Uri,
                        .UniqueReference = uniqueId,
                        .Title = story.Headline
                    }
                    Dim newStory As New Stories.Story With {
                        .Title = story.Headline,
                        .Author = story.Byline,
                        .Body = If(story.BodyText, ""),
                        .ExternalReference = story.Id,
                        .HyperLink = story.Uri,
                        .ItemType = Enums.NewsItemTypeEnum.Story,
                        .CreatedDateUtc = story.FirstCreated,
                        .LastModifiedDateUtc = story.VersionCreated,
                        .Notes = story.DescriptionText,
                        .SourceReference = Source.Reference
                            }
                    ' Without an urgency, Priority keeps the Story's own default, and priority
                    ' routing below uses that value.
                    If story.Urgency.HasValue Then
                        newStory.Priority = story.Urgency.Value
                    End If

                    If story.EmbargoedUntil.HasValue Then
                        ' Puts the formatted embargo date, a line break and the original body into
                        ' the resource text. The embargo time also becomes the story's start date.
                        newStory.Body = String.Format(My.Resources.NewsResources.EmbargoedUntilDateText, story.EmbargoedUntil.Value.ToString("dd MMMM yyyy HH:mm"), Environment.NewLine, newStory.Body)
                        newStory.StartDateUtc = story.EmbargoedUntil.Value
                    End If

                    Dim tags As New List(Of String)

                    ' Category routing runs only when subjects exist. Each subject adds both its
                    ' code and its name as tags.
                    If story.Subject IsNot Nothing Then

                        For Each subj In story.Subject
                            tags.Add(subj.Code)
                            tags.Add(subj.Name)
                        Next
                        source.DoCategoryRouting(newStory, tags)

                    End If

                    source.DoPriorityRouting(newStory, newStory.Priority)

                    source.DoTextOverrides(newStory)

                    Dim contentTypeTest As LDRS.LDRSNewsStory.ContentTypeEnum = LDRS.LDRSNewsStory.ContentTypeEnum.Unknown
                    Dim contentTypeTestResult = [Enum].TryParse(story.Type, True, contentTypeTest)

                    ' Both image and audio attachments depend on this setting, and only the first
                    ' association is looked at.
                    If source.NewsDatabase.DatabaseSettings.AllowImages AndAlso HasItems(story.Associations) Then

                        ' The original image is preferred, and GetFirstImage is used only when it
                        ' is absent.
                        Dim firstImage = story.Associations.FirstOrDefault?.OriginalImage
                        If firstImage Is Nothing Then
                            firstImage = story.Associations.FirstOrDefault?.GetFirstImage
                        End If

                        If firstImage IsNot Nothing Then

                            Dim imageMaxWidth As Integer? = 2048

                            ' Exiting here drops the current story, because it has not yet been
                            ' added to results.
                            If ct.IsCancellationRequested Then Exit For

                            Try
                                ' Only a URL is built here. A failure is logged and the story is
                                ' kept without the image.
                                Dim retVal = Me._LdrsNewsNinja.GetImageUrl(firstImage.Href, imageMaxWidth)
                                newStoryInfo.Attachments.Add(New RemoteAttachment With {
                                           .MimeType = firstImage.MimeType,
                                           .RemoteLocation = retVal,
                                           .UniqueReference = story.Uri
                                       })

                            Catch opc As OperationCanceledException

                            Catch ex As Exception
                                Source.AddToLog(String.Format(My.Resources.NewsResources.ErrorDownloadingImageForStoryValueErrorText, newStory.Title, ex.Message))
                                ___BRDebug.AppendException2(ex)
                            End Try

                        End If

                        ' Picks the first rendition whose MIME type starts with "audio/".
                        Dim audioRendition = story.Associations.FirstOrDefault?.Renditions.FirstOrDefault(Function(r)
                                                                                                              Return r.IsAudio
                                                                                                          End Function)

                        If audioRendition IsNot Nothing Then
                            If ct.IsCancellationRequested Then Exit For

                            Try

                                Dim retVal = Me._LdrsNewsNinja.GetAudioUrl(audioRendition.Href)
                                newStoryInfo.AudioFiles.Add(New RemoteAttachment With {
                                           .MimeType = audioRendition.MimeType,
                                           .RemoteLocation = retVal,
                                           .UniqueReference = story.Uri
                                       })

                            Catch opc As OperationCanceledException

                            Catch ex As Exception
                                Source.AddToLog(String.Format(My.Resources.NewsResources.ErrorDownloadingAudioForStoryValueErrorText, newStory.Title, ex.Message))
                                ___BRDebug.AppendException2(ex)
                            End Try

                        End If

                    End If

                    ' The story is added whether or not its attachments were obtained.
                    newStoryInfo.StoryObject = newStory
                    results.Add(newStoryInfo)
                    Me.Source.Progress.CurrentActionProgress = cn / .Items.Count * 100

                Next

                ' Only reached when the request and loop finish without an exception, and skipped
                ' when cancelled, so a failed or cancelled poll repeats the same window.
                If Not ct.IsCancellationRequested Then
                    Me._LastPollUtc = utcNow - TimeSpan.FromMinutes(30) ' Set last poll date-time back by 30 minutes to account for crawlers and javascript.
                End If

            End With
        Catch ex As Exception

            ' Any failure in the request or the loop is logged here. Stories gathered before the
            ' failure are still returned, and the poll window stays where it was.
            Source.AddToLog(String.Format(Localisation.My.Resources.InternetResources.ErrorPollingTheValueWebServiceErrorText, ex.Message, "LDRS News (UK)"))
            ___BRDebug.AppendException2(ex)

        End Try

        ' On cancellation the progress reset and the timer wait are both skipped.
        If Not ct.IsCancellationRequested Then
            Me.Source.Progress.MultiLineCaption = String.Format(My.Resources.NewsResources.CheckingValueEllipsisText, "LDRS News (UK)")
            Me.Source.Progress.CurrentActionProgress = 100
            delayTask.Wait()
            Me.Source.Progress.MultiLineCaption = ""
            Me.Source.Progress.CurrentActionProgress = 0
        End If

        ' The list is empty when nothing new arrived or the request itself failed.
        Return results

    End Function

End Class
