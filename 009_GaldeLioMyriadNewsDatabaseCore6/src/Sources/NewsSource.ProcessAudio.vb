' Imports one captured news audio file into the Myriad media database and, if configured, links it
' to a matching story. The flow runs in a fixed order: check the local temp file, reserve the next
' record media ID, run auto-erase, import with forced title, reference and category, then record
' the last used ID. After that it optionally finds the story, rewrites the media item and attaches
' the media to the story. Any failure before the import succeeds returns 0 and leaves the file
' unmarked, so it is not added to the processed list.
Imports System.Text.RegularExpressions
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.RunDownLogs
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.ViewFilters
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports GaldeLio.MyriadNewsDatabaseCore6.My
Imports SysSql = System.Data.SqlClient

Namespace Sources
Partial Public Class NewsSource
    Implements IProgress(Of FluentFTP.FtpProgress)

#Region "Capture routines"
#Region "Audio"
    ''' <summary>
    ''' Returns the new media ID on success, or 0 when the temp file is missing, the import fails or
    ''' an exception is thrown.
    ''' </summary>
    Friend Async Function ProcessAudioAsync(audioFile As RemoteAttachment) As Task(Of Int32)
        ___BRDebug.EnterMethod(___BRDebug.DebugMode.Detail)
        Dim story As Story = Nothing

        Try
            Dim localFile As New IO.FileInfo(audioFile.LocalTempLocation)

            ' Returns before reserving any media ID, so a missing temp file consumes no ID.
            If Not localFile.Exists Then
                ___BRDebug.Append(___BRDebug.DebugMode, $"Audio temp file {audioFile.LocalTempLocation} not found")
                Return 0

            End If

            Me.Progress.MultiLineCaption = NewsResources.ProcessingAudioEllipsisText

            Dim originalFileFilename = IO.Path.GetFileName(audioFile.RemoteLocation)
            Dim originalFileWithoutExtension = IO.Path.GetFileNameWithoutExtension(originalFileFilename)

            ' The ID is reserved before the import so it can be passed to auto-erase and to
            ' ImportMediaFileAsync as the target slot.
            audioFile.MediaId = Await GetNextRecordMediaIdAsync()

            ' Called with the ID one past the reserved one. For example, reserving 500 passes 501
            ' together with the configured clear count.
            Await AutoEraseMediaAsync(audioFile.MediaId + 1, Me.Configuration.ClearMediaCount)

            ' Import into the media database
            Dim params As New MyriadMedia.ImportMediaFileParams With {.Progress = Me.Progress, .Flags = MyriadMedia.ImportMediaFileParams.ImportFlags.AsInsert Or MyriadMedia.ImportMediaFileParams.ImportFlags.ToPreview}
            ' ToTop is only added to the AsInsert and ToPreview flags when the database media
            ' setting asks for it.
            If Me.NewsDatabase.MyriadDatabase.DatabaseSettings.Media.ImportAudioAutoTop Then params.Flags = params.Flags Or MyriadMedia.ImportMediaFileParams.ImportFlags.ToTop

            params.Settings.ForceGenerateRemotePreviews = Me.Configuration.CreateRemotePreview

            ' Builds a reference such as "NewsCapture|3|bulletin" for source reference 3 and file
            ' "bulletin.mp3". The same string becomes the forced item title until a story title
            ' replaces it.
            params.Settings.ForceExternalReference = $"NewsCapture|{Me.Reference.ToInvariantString}|{originalFileWithoutExtension}"
            params.Settings.ForceItemTitle = params.Settings.ForceExternalReference

            Me.Progress.MultiLineCaption = String.Format(NewsResources.ImportingValueEllipsisText, originalFileFilename)

            ' Get any forced attributes
            For Each attributesToMove In (From item In Me.NewsDatabase.MyriadDatabase.StationsAttributes
                                          Where item.Key = AttributeTypeInfo.AttributesTypeEnum.ItemCategory)
                ' Within each ItemCategory group, takes the first attribute whose external
                ' reference matches the configured default category, ignoring case. When a match
                ' exists, the source file's own attributes are ignored.
                Dim defaultCategory = (From item In attributesToMove.Value
                                       Where item.ExternalReference.EqualsIgnoreCase(Me.Configuration.DefaultAudioCategory)).FirstOrDefault

                If defaultCategory IsNot Nothing Then
                    params.Settings.AddForceAttribute(defaultCategory)
                    params.Settings.IgnoreSourceItemAttributes = True

                Else
                    ___BRDebug.Append(___BRDebug.DebugMode, $"Could not find Default Audio Category with reference {Me.Configuration.DefaultAudioCategory} in Myriad database")

                End If

            Next

            Dim importResult = Await Me.NewsDatabase.MyriadDatabase.Media.ImportMediaFileAsync(audioFile.MediaId, audioFile.LocalTempLocation, params, True)
            ' The captured target display is updated before the success check, so a failed import
            ' still shows the file being handled.
            DispatchService.Invoke(Sub() Me.CapturedAudioTarget.Text = audioFile.RemoteLocation)

            If Not importResult.Success Then
                Me.AddToLog(String.Format(DatabaseResources.ImportAudioFileIntoMediaFailedValueErrorText, audioFile.MediaId.ToInvariantString, importResult.FailureReason))
                Return 0

            End If

            ' Interlocked.Increment updates the field atomically and returns the new value, so the
            ' assignment stores that same number again.
            Me.CapturedAudioCount = Threading.Interlocked.Increment(Me.CapturedAudioCount)
            Me.AddToLog(String.Format(NewsResources.ImportedNewsAudioValueIntoMediaValueText, originalFileFilename, audioFile.MediaId.ToInvariantString))

            ' Update the last record audio ID
            Await UpdateLastRecordedMediaIdAsync(audioFile.MediaId)

            Dim mediaItem As MediaItem = importResult.MediaItem

            ' Now to get the Story ID and attach it to the media...
            If Me.Configuration.AutoAssignAudio Then
                ' A positive story reference on the attachment is read directly. Otherwise the
                ' story is looked up by this source's reference and the original file name.
                If audioFile.StoryReference > 0 Then
                    story = (Await Me.NewsDatabase.ReadStoryAsync(audioFile.StoryReference)).Result

                Else
                    story = (Await Me.NewsDatabase.ReadStoryFromOriginalAudioFileAsync(Me.Reference, originalFileFilename)).Result

                End If

                If story IsNot Nothing Then
                    ___BRDebug.Append(___BRDebug.DebugMode, $"Found Story ID {story.Reference} - '{story.Title}' for media file '{audioFile.RemoteLocation}'")

                    mediaItem.ItemTitle = story.Title

                    ' Adds the prefix only when it is non-blank and not already present. For
                    ' example, prefix "NEWS: " and title "Fire" give "NEWS: Fire", while "NEWS:
                    ' Fire" stays unchanged. ItemTitleId is reset to 0 only when the title is
                    ' rewritten.
                    If Not String.IsNullOrWhiteSpace(Me.Configuration.AudioConfiguration.ModMediaItemTitle.RawPrefix) AndAlso Not mediaItem.ItemTitle.StartsWith(Me.Configuration.AudioConfiguration.ModMediaItemTitle.RawPrefix) Then
                        mediaItem.ItemTitle = Me.Configuration.AudioConfiguration.ModMediaItemTitle.RawPrefix & mediaItem.ItemTitle
                        mediaItem.ItemTitleId = 0

                    End If

                    audioFile.StoryReference = story.Reference

                Else
                    ___BRDebug.Append(___BRDebug.DebugMode, $"Could not find existing Story for media file '{audioFile.RemoteLocation}'")

                End If

            End If

            mediaItem.OriginalMediaLocation = audioFile.RemoteLocation

            mediaItem.ItemType = MediaItemTypes.News_Audio
            ' The category is set from the configured reference whether or not the forced
            ' attribute lookup above found a match.
            mediaItem.SetFirstAttribute(-1, AttributeTypeInfo.AttributesTypeEnum.ItemCategory, Me.Configuration.DefaultAudioCategory)

            ' A failed write is only logged. Story attachment and marking the file as processed
            ' still go ahead.
            If Not Me.NewsDatabase.MyriadDatabase.Media.WriteItem(mediaItem, MediaItemAdditionalInfoEnum.All, MyriadMedia.WriteMediaItemFlags.DefaultButRaiseEventsAndTouchMedia) Then
                Me.AddToLog(String.Format(NewsResources.FailedToSaveMediaItemValueUnknownErrorText, audioFile.MediaId))

            End If

            Dim saveStory = False
            If Me.Configuration.AutoAssignAudio AndAlso story IsNot Nothing Then
                ' Checks for an existing attachment with this media ID, so a rerun never attaches
                ' the same media twice.
                Dim attachment = (From item In story.MediaAttachments Where item.MediaId = mediaItem.MediaId).FirstOrDefault
                If attachment Is Nothing Then
                    story.MediaAttachments.Add(New StoryMediaAttachment With {
                                               .MediaId = mediaItem.MediaId,
                                               .StoryReference = story.Reference})
                    saveStory = True
                End If

                If Not saveStory Then
                    ' This branch is reached only when an attachment was found, so attachment is
                    ' not Nothing here.
                    ___BRDebug.Append(___BRDebug.DebugMode.Detail, $"Found existing media attachment on Story {story.Reference} : {story.Title} (Media ID {attachment.MediaId}")

                Else
                    ' Write the Story
                    Try
                        Dim saveResult = Await Me.NewsDatabase.WriteStoryAsync(story, True)
                        ' An empty or blank failure message is treated as a successful story
                        ' write.
                        If String.IsNullOrWhiteSpace(saveResult.FailOrExceptionMessage) Then
                            Me.AddToLog(String.Format(NewsResources.AddedMediaIdToStoryValueText, audioFile.MediaId, story.Title))

                        Else
                            Me.AddToLog(String.Format(NewsResources.FailedToAddMediaIdToStoryErrorText, audioFile.MediaId.ToInvariantString, story.Title, saveResult.FailOrExceptionMessage))

                        End If

                    Catch ex As Exception
                        ' Exceptions from the story write are caught here, so they are logged
                        ' without abandoning the media import that already succeeded.
                        Me.AddToLog(String.Format(NewsResources.FailedToAddMediaIdToStoryErrorText, audioFile.MediaId.ToInvariantString, story.Title, ex.Message))

                    End Try

                End If

            End If

            ' Reached even after a failed media item or story write. The early returns and the
            ' outer catch skip it.
            Me.Configuration.AddAudioToProcessedList(audioFile.UniqueReference)

            ' importResult.MediaItem is the same object held in mediaItem, so any edits above are
            ' reflected in the returned ID source.
            Return importResult.MediaItem.MediaId

        Catch ex As Exception
            ' Any unexpected exception is logged against the temp path and reported as 0, like the
            ' other failure paths.
            Me.AddToLog(String.Format(GeneralResources.FailedToImportAudioFileValueErrorText, audioFile.LocalTempLocation, ex.Message))
            Return 0

        Finally
            ' Runs on every exit path, including the early returns, so the debug enter and exit
            ' calls stay paired.
            ___BRDebug.ExitMethod(___BRDebug.DebugMode.Detail)

        End Try

    End Function

#End Region

#End Region

End Class
End Namespace
