' Turns one incoming item from a news source into a saved story. It gets or creates a Story object
' and fills it from a NewsML document or from the configured text fields, depending on the
' configuration. It then applies category, priority and text routing, gathers remote audio and
' image attachments, optionally links audio media, fills in defaults and writes the story to the
' news database. After a successful write it downloads and attaches images, updates the source's
' capture counters and last-story fields, and raises notifications for high-priority stories. The
' CheckForNewStoriesCts cancellation token is checked at several points so that a stop request
' skips the rest of the work.
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Categories
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Processing
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources
Imports GaldeLio.MyriadNewsDatabaseCore6.Stories

Namespace Sources

    Partial Public Class NewsSource


#Region "Process Story"

        ''' <summary>
        ''' Returns True only once WriteStoryAsync has reported no failure message. A null input, a
        ''' missing story, a story discarded for length, cancellation before the save, a save
        ''' failure or any caught exception all return False. Cancellation after the save still
        ''' returns True, because the story is already stored.
        ''' </summary>
        Friend Async Function ProcessStoryAsync(ByVal incomingStory As NewStoryInfo) As Tasks.Task(Of Boolean)

            If incomingStory Is Nothing Then
                Return False
            End If

            Dim currentStory As Story

            ' A StoryObject item already carries its story. Every other type gets a fresh story
            ' from the database, which is stored back on the incoming item so that
            ' AddImageToStoryAsync later works on the same object that was saved.
            If incomingStory.Type = NewStoryInfo.NewStoryTypeEnum.StoryObject Then

                currentStory = incomingStory.StoryObject

            Else

                incomingStory.StoryObject = NewsDatabase.GetNewStory().Result
                currentStory = incomingStory.StoryObject

            End If

            If currentStory Is Nothing Then Return False

            Dim nfileName As String = ""
            Dim success As Boolean

            Try

                Try

                    ' These link fields and the fInStoryLink flag are set first, so they apply
                    ' even to RSS items, which skip all the parsing below.
                    currentStory.SourceReference = Reference
                    currentStory.ExternalReference = incomingStory.ExternalReference
                    currentStory.Flags = currentStory.Flags Or StoryInfo.StoryFlagsEnum.fInStoryLink

                    ' RssFeed items get no parsing, cropping or cancellation check here. Every
                    ' other text source type is handled by the Case Else branch, which goes on to
                    ' look at the text format.
                    Select Case Configuration.TextConfigurationType

                        Case NewsSourceTextBase.TextSourceTypeEnum.RssFeed

                        Case Else

                            If Configuration.TextFormat = TextSourceFormatEnum.NewsML Then

                                Dim newsItems As New NewsMLItemCollection()
                                ' The raw story text is parsed into NewsML items, and only the
                                ' first one is used. An empty result discards the item without
                                ' adding it to the processed list.
                                newsItems.AddFromString(incomingStory.StoryText, incomingStory.SourceItem)

                                If newsItems.Count = 0 Then
                                    Return False
                                End If

                                Dim nextItem As NewsMLItem = newsItems(0)

                                currentStory.Body = nextItem.Body

                                ' The length check runs before the title is copied from the item.
                                ' The log message therefore uses any title the story already had,
                                ' and otherwise the external reference. A discarded item is added
                                ' to the processed list so that it is not picked up again.
                                If Configuration.MinimumStorySize > 0 Then

                                    If currentStory.Body.Length < Configuration.MinimumStorySize Then

                                        If String.IsNullOrWhiteSpace(currentStory.Title) Then
                                            AddToLog(String.Format(My.Resources.NewsResources.DiscardingStoryBelowMinLengthText, currentStory.ExternalReference, currentStory.Body.Length, Configuration.MinimumStorySize))
                                        Else
                                            AddToLog(String.Format(My.Resources.NewsResources.DiscardingStoryBelowMinLengthText, currentStory.Title, currentStory.Body.Length, Configuration.MinimumStorySize))
                                        End If

                                        Configuration.AddStoryToProcessedList(incomingStory.UniqueReference)
                                        Return False

                                    End If

                                End If

                                currentStory.Title = nextItem.Title
                                currentStory.Author = nextItem.Author
                                currentStory.OutCue = nextItem.OutWords
                                currentStory.CreatedDateUtc = nextItem.CreateDateUtc

                                Dim catNames As New List(Of String)

                                ' The main category is passed together with all the keywords, so
                                ' routing can match on any of them.
                                catNames.Add(nextItem.Category)
                                catNames.AddRange(nextItem.Keywords)

                                ' Routing and overrides run before the custom fields below, so
                                ' values such as Priority and Flags set in that block replace
                                ' whatever the routing set.
                                DoCategoryRouting(currentStory, catNames)

                                DoPriorityRouting(currentStory, nextItem.PriorityText)

                                DoTextOverrides(currentStory)

                                ' When the item carries its own custom fields, they overwrite the
                                ' story wholesale. This includes SourceReference,
                                ' ExternalReference and Flags, so the fInStoryLink bit set earlier
                                ' survives only if the item's own flags include it.
                                If nextItem.HasPSquaredCustomFields = True Then

                                    ' If the item's Guid text does not parse, the story gets a new
                                    ' random GUID instead of keeping an invalid one.
                                    If Not Guid.TryParse(nextItem.Guid, currentStory.GUID) Then currentStory.GUID = Guid.NewGuid()
                                    currentStory.SourceReference = Val(Reference)
                                    ' Val reads the leading number of the text and gives 0 for
                                    ' text that is not numeric. A priority of 0 is later replaced
                                    ' by the configured default.
                                    currentStory.Priority = Val(nextItem.Priority)

                                    ' Any non-zero numeric value counts as true. For example, "1"
                                    ' or "2" gives True, while "0" or "abc" gives False.
                                    currentStory.HasHighlightWords = If(Val(nextItem.HasHighlightWords) = 0, False, True)

                                    currentStory.Flags = Val(nextItem.Flags)
                                    currentStory.HyperLink = nextItem.Hyperlink

                                    currentStory.BodyShort = nextItem.BodyShort
                                    currentStory.WebTitle = nextItem.WebTitle
                                    currentStory.WebSubTitle = nextItem.WebSubTitle
                                    currentStory.WebBody = nextItem.WebBody
                                    currentStory.WebBodyShort = nextItem.WebBodyShort
                                    currentStory.DabBody = nextItem.DabBody
                                    currentStory.Cut = nextItem.Cut
                                    currentStory.OriginalAudioFile = nextItem.OriginalAudioFile
                                    currentStory.ExternalReference = nextItem.ExternalReference
                                    currentStory.Notes = nextItem.Notes

                                    currentStory.StartDateUtc = nextItem.StartDateUtc
                                    currentStory.EndDateUtc = nextItem.EndDateUtc
                                    currentStory.DeleteDateUtc = nextItem.DeleteDateUtc


                                End If

                                ' Audio links are kept only when their extension is allowed by the
                                ' audio configuration. Each one is resolved against the audio
                                ' sub-path and keyed as XmlDate:filename, so the same file from a
                                ' different document date gets a different key.
                                If nextItem.AudioFiles.Any = True Then

                                    For Each nImageItem In nextItem.AudioFiles

                                        If Configuration.AudioConfiguration.IsAllowedAudioExtension(IO.Path.GetExtension(nImageItem.RemoteLocation)) Then
                                            Dim newAttachment As New RemoteAttachment
                                            newAttachment.RemoteLocation = GetFullItemPath(Configuration.BasePath, Configuration.AudioConfiguration.SubPath, nImageItem.RemoteLocation)
                                            newAttachment.UniqueReference = $"{nextItem.XmlDate}:{IO.Path.GetFileName(nImageItem.RemoteLocation)}"
                                            incomingStory.AudioFiles.Add(newAttachment)
                                        End If

                                    Next

                                End If

                                ' Image links are not filtered by extension. They are resolved
                                ' against the text sub-path rather than the audio one, and
                                ' collected for download after the story is saved.
                                If nextItem.ImageFiles.Any = True Then

                                    For Each image In nextItem.ImageFiles

                                        Dim newAttachment As New RemoteAttachment
                                        newAttachment.RemoteLocation = GetFullItemPath(Configuration.BasePath, Configuration.TextConfiguration.SubPath, image.RemoteLocation)
                                        newAttachment.UniqueReference = $"{nextItem.XmlDate}:{IO.Path.GetFileName(image.RemoteLocation)}"
                                        incomingStory.Attachments.Add(newAttachment)

                                    Next

                                End If

                            Else

                                If Configuration.TextFormat = TextSourceFormatEnum.TextFile Then

                                    ' Plain text stories start with the capture time as their
                                    ' creation time. A Time field later in the loop can replace
                                    ' it.
                                    currentStory.CreatedDateUtc = Date.UtcNow

                                    ' Fields are handled in their configured order, and null
                                    ' entries are skipped. Because several fields read what
                                    ' earlier fields wrote, the order matters.
                                    For Each fieldItem In Configuration.TextConfiguration.TextFields.Where(Function(t) Not t Is Nothing)
                                        Select Case fieldItem.Type

                                            Case TextFieldMemberEnum.Title

                                                currentStory.Title = fieldItem.Field.GetField(incomingStory.StoryText, currentStory.Title)?.Trim()

                                                ' This check sees the Body as it stands when the
                                                ' Title field is reached. If the body field is
                                                ' configured after the title, the body is still
                                                ' empty at this point and the story is discarded
                                                ' whenever a minimum size is set.
                                                If Configuration.MinimumStorySize > 0 Then

                                                    If String.IsNullOrWhiteSpace(currentStory.Body) OrElse currentStory.Body.Length < Configuration.MinimumStorySize Then

                                                        If String.IsNullOrWhiteSpace(currentStory.Title) Then
                                                            AddToLog(String.Format(My.Resources.NewsResources.DiscardingStoryBelowMinLengthText, currentStory.ExternalReference, If(currentStory.Body Is Nothing, 0, currentStory.Body.Length), Configuration.MinimumStorySize))
                                                        Else
                                                            AddToLog(String.Format(My.Resources.NewsResources.DiscardingStoryBelowMinLengthText, currentStory.Title, If(currentStory.Body Is Nothing, 0, currentStory.Body.Length), Configuration.MinimumStorySize))
                                                        End If


                                                        Configuration.AddStoryToProcessedList(incomingStory.UniqueReference)
                                                        Return False

                                                    End If

                                                End If

                                            Case TextFieldMemberEnum.CategoryCode

                                                nfileName = fieldItem.Field.GetField(incomingStory.StoryText, "")
                                                ' VB string comparison treats Nothing as equal to
                                                ' "", so this test passes only for non-empty text.
                                                ' The variable nfileName is reused as a scratch
                                                ' value for several field types.
                                                If nfileName > "" Then
                                                    DoCategoryRouting(currentStory, {nfileName}.ToList)
                                                End If

                                            Case TextFieldMemberEnum.PriorityCode

                                                nfileName = fieldItem.Field.GetField(incomingStory.StoryText, "")
                                                If nfileName > "" Then
                                                    DoPriorityRouting(currentStory, nfileName)
                                                End If

                                            Case TextFieldMemberEnum.Author

                                                currentStory.Author = fieldItem.Field.GetField(incomingStory.StoryText, currentStory.Author)?.Trim()

                                            Case TextFieldMemberEnum.Cut

                                                currentStory.Cut = fieldItem.Field.GetField(incomingStory.StoryText, currentStory.Cut)?.Trim()

                                            Case TextFieldMemberEnum.OutCue

                                                ' The out cue is read only once a cut has been set,
                                                ' so the Cut field must come before the OutCue field
                                                ' in the configuration.
                                                If currentStory.Cut > "" Then
                                                    currentStory.OutCue = fieldItem.Field.GetField(incomingStory.StoryText, currentStory.OutCue)?.Trim()
                                                End If

                                            Case TextFieldMemberEnum.MediaId

                                                nfileName = fieldItem.Field.GetField(incomingStory.StoryText, "")?.Trim()
                                                ' Val turns text that is not numeric into 0, which
                                                ' skips the lookup. CInt rounds to the nearest
                                                ' integer, so "12.6" looks up media 13.
                                                Dim mediaId As Double = Val(nfileName)

                                                If mediaId > 0 Then
                                                    ' A media attachment is added only when the database
                                                    ' returns an item for that id, so ids that do not
                                                    ' exist are ignored silently.
                                                    Dim m = NewsDatabase.MyriadDatabase.Media.ReadEntireItem(CInt(mediaId), True)
                                                    If Not m Is Nothing Then
                                                        currentStory.MediaAttachments.Add(New GaldeLio.MyriadDatabaseCore6.News.Stories.StoryMediaAttachment With {.MediaId = m.MediaId})
                                                    End If

                                                End If


                                            Case TextFieldMemberEnum.AudioFile

                                                nfileName = fieldItem.Field.GetField(incomingStory.StoryText, currentStory.OriginalAudioFile)

                                                If nfileName > "" Then

                                                    ' Line breaks and single or double quotes are
                                                    ' removed from the file name. The text is tested
                                                    ' again because it may have held nothing but those
                                                    ' characters.
                                                    nfileName = nfileName.Replace(vbCr, "").Replace(vbLf, "").Replace("'", "").Replace(Chr(34), "")

                                                    If nfileName > "" Then
                                                        currentStory.OriginalAudioFile = nfileName.Trim

                                                        ' The cleaned name is resolved against the audio
                                                        ' sub-path and queued like NewsML audio, but with no
                                                        ' UniqueReference set.
                                                        incomingStory.AudioFiles.Add(New RemoteAttachment() With {.RemoteLocation = GetFullItemPath(Configuration.BasePath, Configuration.AudioConfiguration.SubPath, currentStory.OriginalAudioFile)})

                                                    End If

                                                End If


                                            Case TextFieldMemberEnum.Time

                                                nfileName = fieldItem.Field.GetField(incomingStory.StoryText, "")

                                                'strip trailing separator characters from the end of the field
                                                For n As Integer = Len(nfileName) To 1 Step -1
                                                    ' The loop scans back from the end and drops
                                                    ' trailing separators. For example, "10:30." becomes
                                                    ' "10:30". If every character is a separator, no
                                                    ' truncation happens and the text is left as it is.
                                                    Select Case Mid(nfileName, n, 1)
                                                        Case ".", ",", ":", "-", "@"
                                                            Continue For

                                                        Case Else
                                                            nfileName = Left(nfileName, n)
                                                            Exit For
                                                    End Select
                                                Next

                                                Dim ts As TimeSpan
                                                ' If the time text does not parse, ts stays zero and
                                                ' only the date part is used.
                                                Try
                                                    ts = TimeSpan.Parse(nfileName)
                                                Catch ex As Exception

                                                End Try

                                                ' The date text comes from the first configured Date
                                                ' field. When there is no Date field, the stripped
                                                ' time text is what gets parsed below.
                                                Dim datefield As TextFieldItem = Configuration.TextConfiguration.TextFields.Where(Function(tf) tf.Type = TextFieldMemberEnum.Date).FirstOrDefault

                                                If Not datefield Is Nothing Then

                                                    nfileName = datefield.Field.GetField(incomingStory.StoryText, "")

                                                    'strip trailing separator characters from the end of the field
                                                    For n As Integer = Len(nfileName) To 1 Step -1
                                                        Select Case Mid(nfileName, n, 1)
                                                            Case ".", ",", ":", "-", "@"
                                                                Continue For

                                                            Case Else
                                                                nfileName = Left(nfileName, n)
                                                                Exit For
                                                        End Select
                                                    Next

                                                End If

                                                Dim t As Date

                                                ' The date is read in the current culture as local
                                                ' time, then converted to UTC before the time offset
                                                ' is added. On a machine at UTC+1, for example, a
                                                ' date at local midnight becomes 23:00 UTC, and
                                                ' adding 10:30 gives 09:30 UTC, which is 10:30
                                                ' local. If parsing fails, the creation time stays
                                                ' as it was.
                                                If Date.TryParse(nfileName, CultureInfo.CurrentCulture, DateTimeStyles.AllowLeadingWhite Or DateTimeStyles.AllowTrailingWhite Or DateTimeStyles.AllowInnerWhite Or DateTimeStyles.AssumeLocal, t) Then
                                                    currentStory.CreatedDateUtc = t.ToUniversalTime
                                                    currentStory.CreatedDateUtc += ts
                                                End If


                                            ' Every field type not listed above, such as Body,
                                            ' Header or Date, falls here, and each one repeats the
                                            ' same body extraction. A Body field with settings is
                                            ' preferred.
                                            Case Else

                                                Dim nextField As TextFieldItem = Configuration.TextConfiguration.TextFields.Where(Function(tf) tf.Type = TextFieldMemberEnum.Body).FirstOrDefault

                                                If Not nextField Is Nothing AndAlso nextField.Field.HasSettings() Then
                                                    currentStory.Body = nextField.Field.GetField(incomingStory.StoryText, currentStory.Body)?.Trim()
                                                    Exit Select
                                                End If

                                                ' Without a usable Body field, a Header field that
                                                ' matches some text sets the body to everything
                                                ' after the header's end position, trimmed.
                                                nextField = Configuration.TextConfiguration.TextFields.Where(Function(tf) tf.Type = TextFieldMemberEnum.Header).FirstOrDefault
                                                If Not nextField Is Nothing AndAlso nextField.Field.HasSettings() AndAlso nextField.Field.GetField(incomingStory.StoryText, "") > "" Then
                                                    currentStory.Body = Mid(incomingStory.StoryText, nextField.Field.LastEndPosition + 1).Trim()
                                                    Exit Select
                                                End If


                                        End Select

                                    Next

                                Else

                                    ' Other text formats keep any creation time the story already
                                    ' has and get the current time only when none was set.
                                    If currentStory.CreatedDateUtc <= Date.MinValue Then
                                        currentStory.CreatedDateUtc = Date.UtcNow
                                    End If

                                End If

                            End If

                            If CheckForNewStoriesCts.IsCancellationRequested Then Return False

                            ' Cropping runs after all fields are filled and only for sources that
                            ' are not RSS, so routed text and overrides are cropped too.
                            CropAndNormaliseFonts(currentStory)

                    End Select

                    If Configuration.AutoAssignAudio = True Then

                        If Configuration.AudioConfigurationType = NewsSourceAudioBase.AudioSourceTypeEnum.FromStoryLinks Then

                            For Each nAttachment In incomingStory.AudioFiles

                                Dim fileFound As Boolean = False

                                ' Each link is tried at most three times. A 5-second wait and a
                                ' progress caption follow only the first two failed attempts, so a
                                ' missing file costs about 10 seconds before it is logged and
                                ' skipped.
                                For i As Integer = 0 To 2

                                    Await DownloadAudioFileAsync(nAttachment)

                                    If IO.File.Exists(nAttachment.LocalTempLocation) Then
                                        fileFound = True
                                        Exit For
                                    Else
                                        If i = 2 Then
                                            AddToLog(String.Format(My.Resources.GeneralResources.AudioFileValueNotFoundErrorEllipsisText, IO.Path.GetFileName(nAttachment.RemoteLocation)))
                                            Exit For
                                        End If

                                    End If

                                    Progress.CurrentActionCaption = String.Format(My.Resources.NewsResources.WaitingForAudioValueEllipsisText, IO.Path.GetFileName(nAttachment.RemoteLocation))

                                    Await Task.Delay(5000)

                                Next

                                If Not fileFound Then Continue For

                                ' The audio is imported only after its temporary file exists
                                ' locally. A media attachment is added only when the import
                                ' produced a positive MediaId.
                                Await ImportAudioAsync(nAttachment, currentStory)

                                If nAttachment.MediaId > 0 Then
                                    currentStory.MediaAttachments.Add(New GaldeLio.MyriadDatabaseCore6.News.Stories.StoryMediaAttachment With {.MediaId = nAttachment.MediaId, .StoryReference = currentStory.Reference})
                                End If

                            Next


                        Else
                            If Configuration.AudioConfigurationType = NewsSourceAudioBase.AudioSourceTypeEnum.AudioFiles Then
                                Dim audioFileName As String = Nothing

                                ' The stored audio file name is preferred. Otherwise the external
                                ' reference's file name, without its extension, is used. Both are
                                ' lower-cased, so "Story42.XML" gives "story42".
                                If currentStory.OriginalAudioFile > "" Then audioFileName = currentStory.OriginalAudioFile.ToLower

                                If String.IsNullOrWhiteSpace(audioFileName) Then
                                    audioFileName = IO.Path.GetFileNameWithoutExtension(incomingStory.ExternalReference).ToLower
                                End If

                                If Not String.IsNullOrWhiteSpace(audioFileName) Then

                                    currentStory.OriginalAudioFile = audioFileName

                                    Dim mediaIdStart As Integer = MediaRangeStartId
                                    Dim mediaIdEnd As Integer = MediaRangeEndId

                                    ' The media range only decides whether a search runs at all;
                                    ' its bounds do not take part in the search.
                                    If mediaIdStart > 0 AndAlso mediaIdEnd >= mediaIdStart Then

                                        ' The lookup finds media whose title is built from the
                                        ' source reference and the audio name. For example,
                                        ' reference 7 and "story42" give "NewsCapture|7|story42".
                                        ' Only the first match is attached.
                                        Dim searchMediaParams As New SearchMediaParams With {.AdvancedMode = True,
                                                                                         .ItemTitle = $"NewsCapture|{ToInvariantString(Reference)}|{audioFileName}",
                                                                                         .SearchItemTitle = True}

                                        Dim mediaResults = Await NewsDatabase.MyriadDatabase.Media.SearchMediaAsync(searchMediaParams)
                                        Dim mediaItem As MediaItem = mediaResults?.Items?.FirstOrDefault

                                        If Not mediaItem Is Nothing Then
                                            currentStory.MediaAttachments.Add(New GaldeLio.MyriadDatabaseCore6.News.Stories.StoryMediaAttachment With {.MediaId = mediaItem.MediaId})
                                        Else
                                            ___BRDebug.Append2(DebugMode.Debug, $"No Media Item found with ItemTitle of {searchMediaParams.ItemTitle}")
                                        End If


                                    End If


                                End If

                            End If
                        End If

                    End If

                    ' Defaults fill any gaps left by parsing: the source's own Name as the author,
                    ' and the configured category and priority whenever either is zero or
                    ' negative.
                    If String.IsNullOrWhiteSpace(currentStory.Author) Then
                        currentStory.Author = Name
                    End If

                    If currentStory.Category <= 0 Then
                        currentStory.Category = Configuration.DefaultStoryCategory
                    End If

                    If currentStory.Priority <= 0 Then
                        currentStory.Priority = Configuration.DefaultStoryPriority
                    End If

                    ' This is the last cancellation point before the story is written. From here
                    ' on, a stop request no longer discards the story.
                    If CheckForNewStoriesCts.IsCancellationRequested Then Return False

                    Dim res = Await NewsDatabase.WriteStoryAsync(currentStory, True)

                    ' A non-empty failure or exception message means the write failed. The story
                    ' title and message are logged, and the attachment steps below are skipped.
                    If res.FailOrExceptionMessage > "" Then
                        AddToLog(String.Format(My.Resources.NewsResources.FailedToSaveStoryValueErrorText, currentStory.Title, res.FailOrExceptionMessage))
                    Else
                        success = True
                        ' The counter is incremented atomically through Interlocked, because other
                        ' threads may read or change it at the same time.
                        CapturedStoryCount = Interlocked.Increment(CapturedStoryCount)

                        ' The saved story's reference is copied onto every queued audio and image
                        ' attachment so that later steps can tie them back to this story.
                        For Each a In incomingStory.AudioFiles
                            a.StoryReference = res.Result
                        Next

                        If Not (incomingStory.Attachments Is Nothing) AndAlso incomingStory.Attachments.Any Then

                            ' When the database limits images, only the first MaxImages are kept
                            ' in their original order. For example, five images with a limit of
                            ' three keep the first three.
                            If NewsDatabase.DatabaseSettings.RestrictMaxImages Then
                                If Not incomingStory.Attachments Is Nothing AndAlso incomingStory.Attachments.Count > NewsDatabase.DatabaseSettings.MaxImages Then
                                    incomingStory.Attachments = incomingStory.Attachments.Take(NewsDatabase.DatabaseSettings.MaxImages).ToList
                                End If

                            End If

                            For Each a In incomingStory.Attachments
                                a.StoryReference = res.Result
                            Next

                        End If

                        ' Returning here still reports True, because the story has already been
                        ' saved. Only the image downloads and notifications are skipped.
                        If CheckForNewStoriesCts.IsCancellationRequested Then Return success

                        If incomingStory.Attachments.Any Then

                            Await DownloadStoryAttachmentFilesAsync(incomingStory)

                        End If

                        ' Each downloaded image is added to the story, and its temporary file is
                        ' then deleted. A failed delete is ignored, so it does not stop the
                        ' remaining images.
                        For Each nFile In incomingStory.Attachments

                            Await AddImageToStoryAsync(nFile.LocalTempLocation, incomingStory.StoryObject)

                            Try
                                GeneralEx.DFSDelete(nFile.LocalTempLocation)
                            Catch ex As Exception

                            End Try


                        Next


                        ' CRLF is first collapsed to LF and then LF is turned into a space, so
                        ' each CRLF becomes one space rather than two.
                        Dim storyTitle As String = currentStory.Title.Replace(vbCrLf, vbLf).Replace(vbLf, " ")
                        AddToLog(storyTitle)
                        ' The last-story caption shows the story's local modification time,
                        ' rounded up to the second and formatted as hours and minutes, followed by
                        ' the single-line title.
                        LastCapturedStoryTitle = String.Format("({0}): {1}", ToFixedFormat(RoundUpToSecond(currentStory.LastModifiedDateLocal), DateFormatEnum.dfHHMM), storyTitle)
                        LastSuccessfulImportStoryId = currentStory.Reference

                        ' Only the two highest priorities raise notifications: MoreImportant gives
                        ' an important-story notice and MostImportant gives a flash notice. All
                        ' lower priorities raise none.
                        Select Case currentStory.Priority

                            Case StoryPriorityEnum.MoreImportant
                                Dim notificationParams = Notifications.Manager _
                                        .GetNotificationParams(Notifications.NotificationTypeEnum.ImportantStoryNotification,
                                                               currentStory.Title)
                                notificationParams.Title = String.Format(My.Resources.NewsResources.ImportantStoryValueText, currentStory.Title)

                                Try
                                    ' The HTML body is converted to plain text for the notice. If
                                    ' the conversion throws, the raw body is used instead, so the
                                    ' notification is still sent.
                                    notificationParams.LongText = _HtmlHelper.HtmlToText(currentStory.Body)
                                Catch ex As Exception
                                    notificationParams.LongText = currentStory.Body
                                End Try

                                _NewsDatabase.MyriadDatabase.NotificationManager _
                                    .TriggerNotificationAsync(Notifications.NotificationTypeEnum.ImportantStoryNotification,
                                                              Nothing,
                                                              notificationParams)

                            Case StoryPriorityEnum.MostImportant
                                Dim notificationParams = Notifications.Manager _
                                        .GetNotificationParams(Notifications.NotificationTypeEnum.FlashStoryNotification,
                                                               currentStory.Title)
                                notificationParams.Title = String.Format(My.Resources.NewsResources.FlashStoryValueText, currentStory.Title)

                                Try
                                    notificationParams.LongText = _HtmlHelper.HtmlToText(currentStory.Body)
                                Catch ex As Exception
                                    notificationParams.LongText = currentStory.Body
                                End Try


                                _NewsDatabase.MyriadDatabase.NotificationManager _
                                    .TriggerNotificationAsync(Notifications.NotificationTypeEnum.FlashStoryNotification,
                                                              Nothing,
                                                              notificationParams)


                        End Select


                    End If

                Catch ex As Exception

                    ' Any exception in parsing, saving or attachment handling is logged with the
                    ' story title, and success keeps whatever value it had reached.
                    AddToLog(String.Format(My.Resources.NewsResources.FailedToSaveStoryValueErrorText, currentStory.Title, ex.Message))

                End Try

            Finally
                ' The Finally block runs on every exit, including the early Returns inside the
                ' Try, so the debug exit is always recorded.
                ___BRDebug.ExitMethod2(DebugMode.Debug)
            End Try

            Return success

        End Function


#End Region

    End Class

End Namespace
