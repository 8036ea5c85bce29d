' Saves a news story and returns its reference number. The story's fields are cleaned up first:
' dates are stamped, the title is checked, the HTML body is parsed and text lengths are capped.
' The Stories row is then inserted or updated with a single upsert, and the story's StoryMedia
' rows are rebuilt inside a transaction. If settings allow, the linked media items receive the
' story's title and script text. Edit history and the last-filed marker are written after that,
' and StoryWritten is raised last. The story row must be written before the attachments, because a
' new story only gets its Reference from that insert.
#Region "Imports statements"

Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Transactions
Imports GaldeLio.Common6
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6
Imports HtmlAgilityPack
Imports System.Text
Imports GaldeLio.MyriadDatabaseCore6.News.Enums

#End Region

Namespace Database

Partial Public Class NewsDatabase

#Region "Story methods"

    ''' <summary>
    ''' Returns an IntegerResult holding the story's reference, which is newly assigned for a new
    ''' story. The story object itself is changed along the way: its dates, GUID, title, body,
    ''' notes, reference, attachment positions and IsEdited flag. Any exception is logged and
    ''' rethrown, so callers never get a failed result back.
    ''' </summary>
    Public Async Function WriteStoryAsync(story As Story, updateMediaItems As Boolean) As Task(Of IntegerResult) Implements INewsDatabase.WriteStoryAsync

        ' Paired with ExitMethod in the Finally block, so the exit is logged even when the method
        ' throws.
        DebugMode.EnterMethod()

        Try 'catch

            'Ensure that there is a story to save.
            If story Is Nothing Then
                ' Thrown inside the Try, so it is also logged by the Catch before it reaches the
                ' caller.
                Throw New InvalidOperationException(NewsResources.NoStoryToSaveText)
            End If 'story is nothing

            ' Captured before the insert assigns a Reference, because later steps still need to
            ' know that the story was new: the history wording and the category-move check both
            ' depend on it.
            Dim isNewItem = story.Reference = 0
            Dim textContent = ""
            Dim htmlContent = ""

            ' Format the properties.
            ' Update/add the story date and modification date.
            If Not story.CreatedDateUtc.HasValue OrElse story.CreatedDateUtc.Value <= Date.MinValue Then
                ' A story with no creation date, or with Date.MinValue, is treated as brand new.
                ' Both timestamps get the same instant, and that guarantees CreatedDateUtc and
                ' LastModifiedDateUtc have values when the parameters are built.
                story.CreatedDateUtc = Date.UtcNow
                story.LastModifiedDateUtc = story.CreatedDateUtc
            Else
                story.LastModifiedDateUtc = Date.UtcNow
            End If

            'Check the title.
            If String.IsNullOrWhiteSpace(story.Title) Then
                story.Title = NewsResources.UntitledStoryText
            Else
                ' Only reports control characters and does not remove them; the title is saved as
                ' it is. Mid is 1-based, so a tab at the fourth character logs position 4 and code
                ' 09. Only the first bad character is logged.
                For idx As Integer = 1 To Len(story.Title)
                    Dim charCode = Asc(Mid(story.Title, idx, 1))
                    If charCode < 32 Then
                        DebugMode.Append($"{String.Format(NewsResources.InvalidCharacterInStoryTitleText, idx, Asc(Mid(story.Title, idx, 1)).ToString("X2"))}")
                        Exit For
                    End If 'charCode < 32
                Next idx
            End If 'string.IsNullOrWhiteSpace(story.Title)

            'Check if the GUID is not set.
            If story.GUID = Guid.Empty Then story.GUID = Guid.NewGuid()

            'Extract the story text from its rich text.
            Dim htmlDocument As New HtmlDocument
            ' In Visual Basic a Nothing string compares equal to "", so a missing or empty body
            ' skips parsing and leaves htmlContent and textContent empty.
            If story.Body > "" Then
                htmlDocument.LoadHtml(story.Body)
                ' The body is stored back in the parser's normalised form instead of exactly as it
                ' came in.
                htmlContent = htmlDocument.DocumentNode.InnerHtml
                ' Plain InnerText is only a fallback. It is replaced by HtmlHelper.HtmlToText when
                ' that succeeds, or by its HTML-decoded form when HtmlToText throws, and it stays
                ' raw if decoding also fails.
                textContent = htmlDocument.DocumentNode.InnerText
                Try
                    textContent = NewsDbCoreShared.HtmlHelper.HtmlToText(story.Body)
                Catch ex As Exception
                    Try
                        textContent = WebUtility.HtmlDecode(textContent)
                    Catch innerEx As Exception
                        'drop inner catch
                    End Try
                End Try
                'Check for highlight words.
                If htmlDocument.DocumentNode IsNot Nothing AndAlso htmlDocument.DocumentNode.ChildNodes.Any Then
                    'Find and mark all of the highlight words.
                    story.HasHighlightWords = DatabaseSettings.MarkHighlightWords(htmlContent, DatabaseSettings.StoryHighlightFont.Color)
                End If 'htmlDocument.DocumentNode IsNot Nothing AndAlso htmlDocument.DocumentNode.ChildNodes.Any
                ' Done after highlight marking, so the saved body is the parsed HTML.
                story.Body = htmlContent
            End If 'story.Body > "" 

            'Check the body.
            For idx As Integer = 1 To Len(htmlContent)
                ' Only the parsed HTML is scanned, so an empty body skips this check. CR and LF
                ' are allowed, while tab and other control characters are reported. Like the title
                ' check, this only writes a debug entry.
                Dim charCode = Asc(Mid(htmlContent, idx, 1))
                If charCode <> 13 AndAlso charCode <> 10 AndAlso charCode < 32 Then
                    DebugMode.Append(String.Format(NewsResources.InvalidCharacterInStoryBodyText, idx, Asc(Mid(htmlContent, idx, 1)).ToString("X2")))
                    Exit For
                End If 'charCode <> 13 
            Next idx

            'Truncate the title, if it is too long.
            If story.Title.Length > 250 Then
                'The title is too long.  Truncate the title.
                If Not String.IsNullOrWhiteSpace(story.Notes) Then story.Notes &= Environment.NewLine
                story.Notes &= NewsResources.TitleTruncatedFullTitleText & story.Title
                ' A 300-character title keeps its full text in Notes, after a resource prefix and
                ' a new line if notes already existed. The title becomes the first 250 characters
                ' passed through the ellipsis format.
                story.Title = String.Format(NewsResources.ValueEllipsisText, story.Title.Substring(0, 250))
            End If 'story.Title.Length > 250
            ' Left returns an empty string for Nothing, so these eight fields are saved as empty
            ' text, never NULL.
            story.Author = Left(story.Author, 250)
            story.ApprovedBy = Left(story.ApprovedBy, 250)
            story.WebTitle = Left(story.WebTitle, 250)
            story.WebSubTitle = Left(story.WebSubTitle, 250)
            story.OutCue = Left(story.OutCue, 250)
            story.Cut = Left(story.Cut, 250)
            story.OriginalAudioFile = Left(story.OriginalAudioFile, 250)
            story.ExternalReference = Left(story.ExternalReference, 250)

            'Decode any escaped HTML.
            NewsDbCoreShared.HtmlDecodeStory(story)

            ' Only read for existing stories; for new stories it stays 0 and is ignored by the
            ' category-move check.
            Dim previousCategory As Integer

            ' The connection is open here, before the transaction scope exists, which is why it is
            ' enlisted by hand further down.
            Using sqlConnection = Await FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, True)

                Dim sql = ""
                ' One batch covers both cases. An existing Reference updates the row, and
                ' otherwise a row is inserted; a new story has Reference 0, which takes the INSERT
                ' branch as long as no row has Reference 0. The trailing SELECT SCOPE_IDENTITY()
                ' runs after either branch, and its value is only read for new stories.
                sql = "IF EXISTS(SELECT [Reference] FROM [Stories] WHERE [Reference] = @Reference) "
                sql &= "UPDATE [Stories] SET 
                            GUID = @GUID,
                            SourceReference = @SourceReference,
                            CreateDateUtc = @CreateDateUtc,
                            Category = @Category,
                            Priority = @Priority,
                            HasHighlightWords = @HasHighlightWords,
                            Flags = @Flags,
                            Title = @Title,
                            Author = @Author,
                            ApprovedBy = @ApprovedBy,
                            Used = @Used,
                            Hyperlink = @Hyperlink,
                            Body = @Body,
                            BodyShort = @BodyShort,
                            WebTitle = @WebTitle,
                            WebSubTitle = @WebSubTitle,
                            WebBody = @WebBody,
                            WebBodyShort = @WebBodyShort,
                            DABBody = @DABBody,
                            OutCue = @OutCue,
                            Cut = @Cut,
                            OriginalAudioFile = @OriginalAudioFile,
                            ExternalReference = @ExternalReference,
                            Notes = @Notes,
                            LastModifiedUtc = @LastModifiedUtc,
                            StartDateUtc = @StartDateUtc,
                            EndDateUtc = @EndDateUtc,
                            KillDateUtc = @KillDateUtc 
                            WHERE [Reference] = @Reference
                    ELSE
                            INSERT INTO [Stories] (GUID,
                            SourceReference,
                            CreateDateUtc,
                            Category,
                            Priority,
                            HasHighlightWords,
                            Flags,
                            Title,
                            Author,
                            ApprovedBy,
                            Used,
                            Hyperlink,
                            Body,
                            BodyShort,
                            WebTitle,
                            WebSubTitle,
                            WebBody,
                            WebBodyShort,
                            DABBody,
                            OutCue,
                            Cut,
                            OriginalAudioFile,
                            ExternalReference,
                            Notes,
                            LastModifiedUtc,
                            StartDateUtc,
                            EndDateUtc,
                            KillDateUtc) 
                    VALUES (@GUID,
                            @SourceReference,
                            @CreateDateUtc,
                            @Category,
                            @Priority,
                            @HasHighlightWords,
                            @Flags,
                            @Title,
                            @Author,
                            @ApprovedBy,
                            @Used,
                            @Hyperlink,
                            @Body,
                            @BodyShort,
                            @WebTitle,
                            @WebSubTitle,
                            @WebBody,
                            @WebBodyShort,
                            @DABBody,
                            @OutCue,
                            @Cut,
                            @OriginalAudioFile,
                            @ExternalReference,
                            @Notes,
                            @LastModifiedUtc,
                            @StartDateUtc,
                            @EndDateUtc,
                            @KillDateUtc); 
                            SELECT SCOPE_IDENTITY()"

                Using storyCommand As New SqlCommand(sql, sqlConnection)
                    With storyCommand.Parameters
                        'Add the parameters.
                        .AddWithValue("@Reference", story.Reference)
                        .AddWithValue("@GUID", story.GUID)
                        ' CObj boxes the value so that Nothing falls through to DBNull.Value and
                        ' the column receives NULL instead of a missing parameter.
                        .AddWithValue("@SourceReference", If(CObj(story.SourceReference), DBNull.Value))
                        ' Always set by this point, because of the date stamping at the top of the
                        ' method.
                        .AddWithValue("@CreateDateUtc", story.CreatedDateUtc)         'required.
                        .AddWithValue("@Category", story.Category)
                        .AddWithValue("@Priority", story.Priority)
                        .AddWithValue("@HasHighlightWords", story.HasHighlightWords)
                        ' The Flags enum is stored as its integer value.
                        .AddWithValue("@Flags", CInt(story.Flags))
                        .AddWithValue("@Title", If(CObj(story.Title), DBNull.Value))
                        .AddWithValue("@Author", If(CObj(story.Author), DBNull.Value))
                        .AddWithValue("@ApprovedBy", If(CObj(story.ApprovedBy), DBNull.Value))
                        .AddWithValue("@Used", If(CObj(story.Used), DBNull.Value))
                        .AddWithValue("@Hyperlink", If(CObj(story.HyperLink), DBNull.Value))
                        ' Body, WebBody, WebBodyShort and Notes pass through TrimHtmlElements with
                        ' the shared parsed document before being sent. BodyShort and DabBody are
                        ' sent unchanged.
                        Dim trimmedBody = TrimHtmlElements(htmlDocument, story.Body, "p", True, True)
                        .AddWithValue("@Body", If(CObj(trimmedBody), DBNull.Value))
                        .AddWithValue("@BodyShort", If(CObj(story.BodyShort), DBNull.Value))
                        .AddWithValue("@WebTitle", If(CObj(story.WebTitle), DBNull.Value))
                        .AddWithValue("@WebSubTitle", If(CObj(story.WebSubTitle), DBNull.Value))
                        trimmedBody = TrimHtmlElements(htmlDocument, story.WebBody, "p", True, True)
                        .AddWithValue("@WebBody", If(CObj(trimmedBody), DBNull.Value))
                        trimmedBody = TrimHtmlElements(htmlDocument, story.WebBodyShort, "p", True, True)
                        .AddWithValue("@WebBodyShort", If(CObj(trimmedBody), DBNull.Value))
                        .AddWithValue("@DABBody", If(CObj(story.DabBody), DBNull.Value))
                        .AddWithValue("@OutCue", If(CObj(story.OutCue), DBNull.Value))
                        .AddWithValue("@Cut", If(CObj(story.Cut), DBNull.Value))
                        .AddWithValue("@OriginalAudioFile", If(CObj(story.OriginalAudioFile), DBNull.Value))
                        .AddWithValue("@ExternalReference", If(CObj(story.ExternalReference), DBNull.Value))
                        trimmedBody = TrimHtmlElements(htmlDocument, story.Notes, "p", True, True)
                        .AddWithValue("@Notes", If(CObj(trimmedBody), DBNull.Value))
                        ' Safe to use .Value, because both date branches at the top assign
                        ' LastModifiedDateUtc.
                        .AddWithValue("@LastModifiedUtc", story.LastModifiedDateUtc.Value)
                        ' Any date earlier than the smallest SQL Server datetime is stored as
                        ' NULL; for example, an unset Date.MinValue start date becomes NULL. The
                        ' story's DeleteDateUtc goes into the KillDateUtc column.
                        .AddWithValue("@StartDateUtc", If(story.StartDateUtc < SqlTypes.SqlDateTime.MinValue.Value, DBNull.Value, CType(story.StartDateUtc, Object)))
                        .AddWithValue("@EndDateUtc", If(story.EndDateUtc < SqlTypes.SqlDateTime.MinValue.Value, DBNull.Value, CType(story.EndDateUtc, Object)))
                        .AddWithValue("@KillDateUtc", If(story.DeleteDateUtc < SqlTypes.SqlDateTime.MinValue.Value, DBNull.Value, CType(story.DeleteDateUtc, Object)))

                        If isNewItem Then
                            'Add the new record and store the reference number.
                            Dim referenceValue = Await DatabaseMethods.ExecuteScalarRetryAsync(storyCommand, 5, 250)
                            ' The new identity comes back from SCOPE_IDENTITY as a numeric object;
                            ' Val turns it into a number before the conversion to Integer.
                            story.Reference = CInt(Val(referenceValue))

                        Else
                            'Read the previous category.
                            Using getCategoryCommand As New SqlCommand("SELECT [Category] FROM [Stories] WHERE [Reference] = @Ref", sqlConnection)
                                getCategoryCommand.Parameters.AddWithValue("@Ref", story.Reference)
                                ' Must run before the update, while the row still holds the old
                                ' category; it feeds the move entry in the edit history.
                                previousCategory = CInt(Await DatabaseMethods.ExecuteScalarRetryAsync(getCategoryCommand, 5, 250))
                            End Using 'getCategoryCommand

                            'Update the record.
                            Await DatabaseMethods.ExecuteNonQueryRetryAsync(storyCommand, 5, 250)
                        End If 'isNewItem

                    End With 'storyCommand.Parameters
                End Using 'storyCommand

                'Start a transaction.
                Using transaction = DatabaseMethods.CreateTransactionScope(IsolationLevel.ReadCommitted)
                    ' The connection was opened before the scope, so it joins the scope's transaction here.
                    sqlConnection.EnlistTransaction(Transactions.Transaction.Current)

                    'Delete the existing media attachments.
                    Using deleteMediaCommand As New SqlCommand("DELETE FROM [StoryMedia] WHERE [StoryReference] = @StoryID", sqlConnection)
                        ' This delete and the inserts below commit together when the scope
                        ' completes, and they roll back together if anything throws first. The
                        ' Stories row written above is outside this transaction. With an empty
                        ' attachment list, the story ends up with no StoryMedia rows.
                        deleteMediaCommand.Parameters.AddWithValue("@StoryID", story.Reference)
                        Await DatabaseMethods.ExecuteNonQueryRetryAsync(deleteMediaCommand, 5, 250)
                    End Using 'deleteMediaCommand

                    If story.MediaAttachments.Any Then
                        'add the media attachments.
                        Dim cnt = 0
                        For Each attachment In story.MediaAttachments
                            cnt += 1
                            ' Positions are rebuilt from 1 in list order on every save; three
                            ' attachments get 1, 2 and 3, whatever positions they had before.
                            attachment.Position = cnt
                            sql = "INSERT INTO [StoryMedia] ([StoryReference],[Position],[MediaId]) VALUES (@StoryReference,@Position,@MediaId); SELECT SCOPE_IDENTITY()"
                            Using insertMediaCommand As New SqlCommand(sql, sqlConnection)
                                insertMediaCommand.Parameters.AddWithValue("@StoryReference", story.Reference)
                                insertMediaCommand.Parameters.AddWithValue("@Position", attachment.Position)
                                insertMediaCommand.Parameters.AddWithValue("MediaId", attachment.MediaId)
                                ' Every attachment is re-inserted, but only one without a
                                ' Reference takes the new identity. Attachments that already have
                                ' a Reference keep it.
                                If attachment.Reference = 0 Then
                                    attachment.Reference = CInt(Await DatabaseMethods.ExecuteScalarRetryAsync(insertMediaCommand, 5, 250))
                                Else
                                    Await DatabaseMethods.ExecuteNonQueryRetryAsync(insertMediaCommand, 5, 250)
                                End If
                            End Using 'insertMediaCommand
                        Next attachment
                    End If 'story.MediaAttachments.Any

                    'Commit the transaction.
                    transaction.Complete()
                End Using 'transaction

            End Using 'sqlConnection

            'Update the media details, if required.
            If updateMediaItems AndAlso DatabaseSettings.UpdateAudioWithStoryDetails Then
                ' The media update is skipped when the attachment list is empty.
                If Not Equals(story.MediaAttachments?.Any, False) Then
                    ' Only attachments accepted by HasNonNilMediaId are looked up in the media
                    ' database.
                    For Each attachment In story.MediaAttachments.Where(AddressOf HasNonNilMediaId)
                        'Get the media item.
                        Dim mediaItem = MyriadDatabase.Media.ReadItem(attachment.MediaId, 0, MediaItemAdditionalInfoEnum.Notes, False, True)
                        If mediaItem IsNot Nothing Then
                            'Update the details.
                            mediaItem.ItemTitle = Trim(story.Title)
                            ' Only the first artist's name is cleared; any further artists are
                            ' left as they are.
                            If mediaItem.Artists.Any Then mediaItem.Artists(0).ArtistName = ""
                            mediaItem.ItemDescription = ""
                            mediaItem.ContentType = MediaContentTypesEnum.Talk
                            mediaItem.ItemType = MediaItemTypes.ScriptMessage

                            'Add the notes.
                            If textContent > "" Then
                                ' A media item keeps at most this one script note from the story:
                                ' an existing Script note is overwritten, and otherwise a new one
                                ' is added.
                                Dim existingScriptNote = mediaItem.Notes.Where(Function(note) note.NoteType = NoteType.NotesTypeEnum.Script).FirstOrDefault
                                If existingScriptNote Is Nothing Then
                                    existingScriptNote = New MediaNote(textContent, NoteType.NotesTypeEnum.Script)
                                    mediaItem.Notes.Add(existingScriptNote)
                                Else
                                    existingScriptNote.Notes = textContent
                                End If
                                ' The write happens only when the story has text, so the title and
                                ' type changes above reach the database only in that case.
                                ' DoNotUpdateDateModified keeps the media item's modified date
                                ' unchanged.
                                MyriadDatabase.Media.WriteItem(mediaItem, MediaItemAdditionalInfoEnum.Notes, WriteMediaItemFlags.DoNotUpdateDateModified)
                            End If

                        End If
                    Next attachment
                End If
            End If
            ' Cleared after the database and media work has succeeded.
            story.IsEdited = False

            ' Local time is kept for SetLastItemFiledAsync, while the history entries receive the
            ' UTC form of the same instant.
            Dim mTime As Date = Now
            Dim previousNewsItemCategory As Category = Nothing
            Dim cat = New Category()
            cat.Categories.AddRange(DatabaseSettings.StoryCategories)
            ' Looks up the story's current category in a root built from the configured story
            ' categories; the result is read through previousNewsItemCategory. When an existing
            ' story's category number has changed, the history gets a move entry with that
            ' category's description, or the raw number when no match is found.
            FindCategory(story.Category, cat, previousNewsItemCategory)

            'Log the move to another database.
            If Not isNewItem AndAlso previousCategory <> story.Category Then Await AddToEditHistoryAsync(NewsItemTypeEnum.Story, story.Reference, mTime.ToUniversalTime, String.Format(NewsResources.StoryMovedToCategoryValueText, If(previousNewsItemCategory IsNot Nothing, previousNewsItemCategory.Description, story.Category)))

            'Export story.
            If previousNewsItemCategory IsNot Nothing AndAlso previousNewsItemCategory.WriteToScriptFile Then
                Try
                    ' Overwrites a text file named after the sanitised category description with
                    ' the plain story text. Any file error is ignored, because the story is
                    ' already saved by this point.
                    File.WriteAllText(IO.Path.Combine(MyriadDatabase.FileLocations.Scripts, SanitiseString(previousNewsItemCategory.Description) & ".txt"), textContent)
                Catch
                    'drop exceptions.
                End Try
            End If
            Dim sb = New StringBuilder()

            ' Stays 0 when the body is blank or whitespace.
            Dim bodyLength As Integer
            If Not String.IsNullOrWhiteSpace(story.Body) Then
                bodyLength = story.Body.Length
            End If
            If isNewItem Then
                ' The same entry format is used in both branches; only the verb differs, captured
                ' for new stories and saved for existing ones.
                sb.Append(String.Format(NewsResources.StoryEditHistoryEntryText, NewsResources.CapturedText, bodyLength))
            Else
                sb.Append(String.Format(NewsResources.StoryEditHistoryEntryText, GeneralResources.SavedText, bodyLength))
            End If

            'Log the edit.
            Await AddToEditHistoryAsync(NewsItemTypeEnum.Story, story.Reference, mTime.ToUniversalTime, sb.ToString)

            ' Set the last item information.
            Await SetLastItemFiledAsync(NewsItemTypeEnum.Story, mTime)

            'Raise the event.
            Dim user = CurrentUser
            ' Raised last, after the database, media and history writes, so handlers see the final
            ' reference and state.
            RaiseEvent StoryWritten(Me, New UnitaryEventArgs(Of NewsItemBase)(story))

            'Return success.
            Return New IntegerResult(story.Reference)

        Catch ex As Exception
            ' The bare Throw keeps the original stack trace after logging.
            ___BRDebug.AppendException(ex)
            Throw
        Finally
            ' Runs on both the success and exception paths.
            DebugMode.ExitMethod()
        End Try 'catch

    End Function

#End Region

End Class 'NewsDatabase

End Namespace 'GaldeLio.MyriadNewsDatabaseCore6.Database
