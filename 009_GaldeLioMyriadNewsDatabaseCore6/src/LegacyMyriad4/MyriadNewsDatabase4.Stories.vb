' Saves a news story into the legacy Stories table and then rebuilds the rows that link it to
' media items in StoriesAudio. Before any SQL runs, WriteStoryAsync fills in missing timestamps,
' title and GUID, stores the parsed body with highlight markup, logs stray control characters and
' cuts text fields to 250 characters. A single IF EXISTS batch then updates the row or inserts it
' and returns the new identity. After that come the link rows, optional updates to the linked
' media items, a history entry for a category move and a save history entry, the last-filed time
' and the StoryWritten event, in that order and on the same connection.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6

Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
    Implements GaldeLio.MyriadDatabaseCore6.News.Database.INewsDatabase

#Region "WriteStory (Async)"
    ''' <summary>
    ''' Writes a story to the Story table and sets its reference inside the supplied object.
    ''' A story reference is assigned automatically inside the supplied object. 
    ''' </summary>
    ''' <param name="story">The story object (required).</param>
    ''' <param name="updateMediaItems">True to update attached media items with story information.</param>
    ''' <returns>An IntegerResult containing the story reference or error.</returns>
    Public Async Function WriteStoryAsync(ByVal story As Story,
                                          ByVal updateMediaItems As Boolean) _
                                          As Task(Of IntegerResult) Implements INewsDatabase.WriteStoryAsync

        ' Name passed to the entry and exit trace calls so their output can be matched to this
        ' method.
        Const procName As String = "WriteStoryAsync"
        EnterMethod2(DebugMode, "", procName)

        ' A missing story is reported through the result, not thrown: the caller gets reference 0
        ' with an ArgumentNullException attached.
        If story Is Nothing Then
            ExitMethod2(DebugMode, "No story object supplied", procName)
            Return New IntegerResult(0, New ArgumentNullException(NameOf(story)))
        End If

        ' Captured before any write, because the insert sets Reference and the flag must still
        ' tell a create from a save in the history text and in the category check.
        Dim isNew As Boolean = story.Reference <= 0

        ' plainText keeps the body's text without tags for the media item notes; bodyText is
        ' reused later for each HTML field before it is written.
        Dim plainText = ""
        Dim bodyText = ""

        ' On the first save the created and last-modified times are the same value; later saves
        ' only move the last-modified time.
        If story.CreatedDateUtc Is Nothing Then
            story.CreatedDateUtc = DateTime.UtcNow
            story.LastModifiedDateUtc = story.CreatedDateUtc
        Else
            story.LastModifiedDateUtc = DateTime.UtcNow
        End If

        'Title
        If String.IsNullOrWhiteSpace(story.Title) Then
            story.Title = My.Resources.NewsResources.UntitledStoryText
        Else
            ' Only reports the first control character found (code below 32) and leaves the title
            ' unchanged; a tab at position 5 logs position 5 and hex 09.
            For i = 1 To Len(story.Title)
                If Asc(Mid(story.Title, i, 1)) < 32 Then
                    Append(String.Format(My.Resources.NewsResources.InvalidCharacterInStoryTitleText, i, Asc(Mid(story.Title, i, 1)).ToString("X2")), DebugMode, DebugIndent.None)
                    Exit For
                End If
            Next
        End If

        ' The GUID is only written by the INSERT branch, so an existing row keeps the GUID it
        ' already has.
        If story.GUID.Equals(Guid.Empty) Then
            story.GUID = Guid.NewGuid
        End If

        ' One parser instance serves both this body parse and every later TrimHtmlElements call.
        Dim htmlDoc As New HtmlAgilityPack.HtmlDocument

        'get body content
        If story.Body > "" Then
            'always load to improve performance. Microsoft indicates it may already be loaded through the constructor
            htmlDoc.LoadHtml(story.Body)

            ' bodyText holds the body as the parser reads it back, and the highlight step then
            ' marks words in it.
            bodyText = htmlDoc.DocumentNode.InnerHtml
            ' Text with the tags removed; it is used later only as the media item's comment note.
            plainText = htmlDoc?.DocumentNode?.InnerText

            If htmlDoc.DocumentNode IsNot Nothing AndAlso htmlDoc.DocumentNode.ChildNodes.Any Then
                ' The flag comes from MarkHighlightWords and is only set when the parsed body has
                ' at least one node, so a body with no nodes keeps its earlier flag.
                story.HasHighlightWords = DatabaseSettings.MarkHighlightWords(bodyText, DatabaseSettings.StoryHighlightFont.Color)
            End If

            'save with html highlight words
            story.Body = bodyText
        End If

        ' Runs on the processed body; when Body was empty bodyText is still empty and the loop
        ' does nothing. CR and LF are allowed, and as with the title only the first other control
        ' character is logged.
        For i = 1 To Len(bodyText)
            Dim [char] As Integer = Asc(Mid(bodyText, i, 1))
            If Not [char] = 13 AndAlso Not [char] = 10 AndAlso [char] < 32 Then
                Append(String.Format(My.Resources.NewsResources.InvalidCharacterInStoryBodyText, i, Asc(Mid(bodyText, i, 1)).ToString("X2")), DebugMode, DebugIndent.None)
                Exit For
            End If
        Next

        ' A title of 300 characters is cut to its first 250, wrapped in the ellipsis format, and
        ' the full 300-character title is added to Notes, on a new line if Notes already had text.
        If story.Title.Length > 250 Then
            If Not String.IsNullOrWhiteSpace(story.Notes) Then
                story.Notes += Environment.NewLine
            End If
            story.Notes += My.Resources.NewsResources.TitleTruncatedFullTitleText & story.Title
            story.Title = String.Format(My.Resources.NewsResources.ValueEllipsisText, story.Title.Substring(0, 250))
        End If

        ' Each of these fields is cut to at most 250 characters before the parameters are bound.
        story.Author = Left(story.Author, 250)
        story.ApprovedBy = Left(story.ApprovedBy, 250)
        story.Used = Left(story.Used, 250)
        story.WebTitle = Left(story.WebTitle, 250)
        story.WebSubTitle = Left(story.WebSubTitle, 250)
        story.OutCue = Left(story.OutCue, 250)
        story.Cut = Left(story.Cut, 250)
        story.OriginalAudioFile = Left(story.OriginalAudioFile, 250)
        story.ExternalReference = Left(story.ExternalReference, 250)

        ' Every command below shares this connection, which is disposed only after the event has
        ' been raised.
        Using dbc = Await GetNewDbConnectionAsync()
            Dim sql = ""
            Dim currentCategory As Integer

            If True Then
                ' One batch does both jobs: a row that exists is updated and the batch returns
                ' nothing, while a missing reference falls to the INSERT, whose SCOPE_IDENTITY
                ' gives the new key.
                sql = "IF EXISTS(SELECT [Reference] FROM [Stories] WHERE [Reference] = @Reference) "
                sql += "UPDATE [Stories] SET 
                            SourceReference = @SourceReference,
                            Category = @Category,
                            Type = @Type,
                            Priority = @Priority,
                            HasHighlightWords = @HasHighlightWords,
                            Flags = @Flags,
                            Title = @Title,
                            Author = @Author,
                            ApprovedBy=@ApprovedBy,
                            Used=@Used,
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
                            LastModified = @LastModified,
                            StartDate = @StartDate,
                            EndDate = @EndDate,
                            KillDate = @KillDate 
                            WHERE [Reference] = @Reference 
                    ELSE
                            INSERT INTO [Stories] (GUID,
                            SourceReference,
                            Created,
                            Category,
                            Type,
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
                            LastModified,
                            StartDate,
                            EndDate,
                            KillDate) 
                    VALUES (@GUID,
                            @SourceReference,
                            @Created,
                            @Category,
                            @Type,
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
                            @LastModified,
                            @StartDate,
                            @EndDate,
                            @KillDate); 
                            SELECT SCOPE_IDENTITY()"

                ' @GUID and @Created only appear in the INSERT branch, so an update never changes
                ' them.
                Using dbCmd As New SqlCommand(sql, dbc)
                    With dbCmd.Parameters
                        .AddWithValue("@Reference", story.Reference)
                        .AddWithValue("@GUID", story.GUID)
                        ' Each optional value is cast to Object so that If can fall back to
                        ' DBNull.Value when the property is Nothing.
                        .AddWithValue("@SourceReference", If(CType(story.SourceReference, Object), DBNull.Value))
                        .AddWithValue("@Created", story.CreatedDateUtc)
                        .AddWithValue("@Category", story.Category)

                        'set base type for legacy support
                        .AddWithValue("@Type", 0)

                        .AddWithValue("@Priority", story.Priority)
                        .AddWithValue("@HasHighlightWords", story.HasHighlightWords)
                        .AddWithValue("@Flags", CInt(story.Flags))
                        .AddWithValue("@Title", If(CType(story.Title, Object), DBNull.Value))
                        .AddWithValue("@Author", If(CType(story.Author, Object), DBNull.Value))
                        .AddWithValue("@ApprovedBy", If(CType(story.ApprovedBy, Object), DBNull.Value))
                        .AddWithValue("@Used", If(CType(story.Used, Object), DBNull.Value))
                        .AddWithValue("@Hyperlink", If(CType(story.HyperLink, Object), DBNull.Value))

                        ' Body is written from the trimmed copy, not from story.Body, so the
                        ' stored column can differ from the object after the save.
                        bodyText = NewsCoreShared.TrimHtmlElements(htmlDoc, story.Body, "p", True, True)

                        'The myriad4 web site expects each story to only have one paragraph,
                        'so breaks must be made with line breaks instead
                        .AddWithValue("@Body", If(CType(bodyText, Object), DBNull.Value))

                        .AddWithValue("@BodyShort", If(CType(story.BodyShort, Object), DBNull.Value))
                        .AddWithValue("@WebTitle", If(CType(story.WebTitle, Object), DBNull.Value))
                        .AddWithValue("@WebSubTitle", If(CType(story.WebSubTitle, Object), DBNull.Value))

                        ' WebBody, WebBodyShort and Notes go through the same paragraph trimming
                        ' before they are bound; BodyShort and DabBody are written as they are.
                        bodyText = NewsCoreShared.TrimHtmlElements(htmlDoc, story.WebBody, "p", True, True)
                        .AddWithValue("@WebBody", If(CType(bodyText, Object), DBNull.Value))

                        bodyText = NewsCoreShared.TrimHtmlElements(htmlDoc, story.WebBodyShort, "p", True, True)
                        .AddWithValue("@WebBodyShort", If(CType(bodyText, Object), DBNull.Value))

                        .AddWithValue("@DABBody", If(CType(story.DabBody, Object), DBNull.Value))
                        .AddWithValue("@OutCue", If(CType(story.OutCue, Object), DBNull.Value))
                        .AddWithValue("@Cut", If(CType(story.Cut, Object), DBNull.Value))
                        .AddWithValue("@OriginalAudioFile", If(CType(story.OriginalAudioFile, Object), DBNull.Value))
                        .AddWithValue("@ExternalReference", If(CType(story.ExternalReference, Object), DBNull.Value))

                        bodyText = NewsCoreShared.TrimHtmlElements(htmlDoc, story.Notes, "p", True, True)
                        .AddWithValue("@Notes", If(CType(bodyText, Object), DBNull.Value))

                        ' Taken again here, so the stored LastModified may differ slightly from
                        ' story.LastModifiedDateUtc set earlier.
                        .AddWithValue("@LastModified", Now.ToUniversalTime)

                        ' Dates earlier than the smallest value SqlDateTime can hold, such as
                        ' DateTime.MinValue, are stored as NULL rather than failing the command.
                        .AddWithValue("@StartDate", If(story.StartDateUtc < SqlDateTime.MinValue.Value, DBNull.Value, CType(story.StartDateUtc, Object)))
                        .AddWithValue("@EndDate", If(story.EndDateUtc < SqlDateTime.MinValue.Value, DBNull.Value, CType(story.EndDateUtc, Object)))
                        .AddWithValue("@KillDate", If(story.DeleteDateUtc < SqlDateTime.MinValue.Value, DBNull.Value, CType(story.DeleteDateUtc, Object)))
                    End With

                    If isNew Then
                        ' SCOPE_IDENTITY comes back as a decimal, so it passes through Val and
                        ' CInt to become the integer reference.
                        story.Reference = CInt(Val(Await dbCmd.ExecuteScalarRetryAsync(5, 250)))
                    Else
                        'get the current category so that a move can be logged afterwards
                        Using categoryCmd As New SqlCommand("SELECT [Category] FROM [Stories] WHERE [Reference] = @Ref", dbc)
                            With categoryCmd.Parameters
                                .AddWithValue("@Ref", story.Reference)
                            End With

                            ' Read before the batch runs so the old category is still available.
                            ' If no row exists the scalar is Nothing and CInt turns it into 0.
                            currentCategory = CInt(Await categoryCmd.ExecuteScalarRetryAsync(5, 250))
                        End Using

                        ' A reference with no row takes the insert branch, so its new identity is kept.
                        Dim insertedReference = Await dbCmd.ExecuteScalarRetryAsync(5, 250)
                        ' When the UPDATE branch ran, the batch returns no value, so the reference
                        ' stays as it was.
                        If insertedReference IsNot Nothing AndAlso Not IsDBNull(insertedReference) Then
                            story.Reference = CInt(insertedReference)
                        End If
                    End If
                End Using
            End If

            If True Then
                ' All link rows for the story are deleted and then written again from
                ' MediaAttachments, so an empty list leaves the story with no links.
                sql = "DELETE FROM [StoriesAudio] WHERE [StoryReference] = @StoryID"

                Using dbCmd As New SqlCommand(sql, dbc)
                    With dbCmd.Parameters
                        .AddWithValue("@StoryID", story.Reference)
                    End With

                    Await dbCmd.ExecuteNonQueryRetryAsync(5, 250)
                End Using
            End If

            'save media item links
            If story.MediaAttachments.Any Then
                ' One INSERT per attachment, storing Position and MediaId exactly as given, with
                ' no check for duplicates.
                For Each attachment In story.MediaAttachments

                    sql = "INSERT INTO [StoriesAudio] ([StoryReference],[Position],[HDReference]) " &
                              "VALUES (@StoryReference,@Position,@MediaId);"

                    Using dbCmd As New SqlCommand(sql, dbc)
                        With dbCmd.Parameters
                            .AddWithValue("@StoryReference", story.Reference)
                            .AddWithValue("@Position", attachment.Position)
                            .AddWithValue("@MediaId", attachment.MediaId)
                        End With

                        Await dbCmd.ExecuteNonQueryRetryAsync(5, 250)

                    End Using
                Next
            End If

            ' The caller's flag and the database setting must both be on before any media item is
            ' changed.
            If updateMediaItems AndAlso DatabaseSettings.UpdateAudioWithStoryDetails Then
                If Not Object.Equals(story.MediaAttachments?.Any, False) Then
                    ' Only attachments that pass IsActiveAttachment are changed; every attachment
                    ' still got its link row above.
                    For Each attach In story.MediaAttachments.Where(AddressOf IsActiveAttachment)
                        ' The item is read with its notes, because the comment note is either
                        ' replaced or added below.
                        Dim item = MyriadDatabase.Media.ReadItem(attach.MediaId, 0, MediaItemAdditionalInfoEnum.Notes, False, True)

                        If item IsNot Nothing Then
                            ' The item takes the story title, and its first artist name and its
                            ' description are cleared.
                            item.ItemTitle = Trim(story.Title)
                            If item.Artists.Any Then item.Artists(0).ArtistName = ""
                            item.ItemDescription = ""

                            'by default set the item content type to news. This can be changed later if desired
                            item.ContentType = MediaContentTypesEnum.News
                            item.ItemType = MediaItemTypes.Story

                            ' WriteItem is only called inside this block, so changes to a media
                            ' item are saved only when the story body had some text.
                            If plainText > "" Then
                                ' Only the first comment-type note is reused; when there is none,
                                ' a new one is added holding the plain body text.
                                Dim noteFirstOrDefault = item.Notes.FirstOrDefault(Function(f) f.NoteType?.NotesType = NoteType.NotesTypeEnum.CommentNote)

                                If noteFirstOrDefault Is Nothing Then
                                    noteFirstOrDefault = New MediaNote(plainText, NoteType.NotesTypeEnum.CommentNote)
                                    item.Notes.Add(noteFirstOrDefault)
                                Else
                                    noteFirstOrDefault.Notes = plainText
                                End If

                                MyriadDatabase.Media.WriteItem(item, MediaItemAdditionalInfoEnum.Notes, WriteMediaItemFlags.NoTransaction)
                            End If
                        End If
                    Next
                End If
            End If

            'reset edit flag
            story.IsEdited = False

            ' Local time: it is converted to UTC for the history entries and passed unconverted to
            ' SetLastItemFiledAsync.
            Dim currentDate = Now

            'changed categories
            If Not isNew AndAlso currentCategory <> story.Category Then
                Dim categoryInfo As Category = Nothing
                Dim cats As New Category

                ' The story categories are wrapped in a temporary parent so FindCategory can
                ' search them; when the category is not found, the history text shows the category
                ' number instead of its description.
                cats.Categories.AddRange(_StoryCategories)

                FindCategory(story.Category, cats, categoryInfo)

                Await AddToEditHistoryAsync(NewsItemTypeEnum.Story, story.Reference, currentDate.ToUniversalTime,
                                                String.Format(My.Resources.NewsResources.StoryMovedToCategoryValueText, If(categoryInfo Is Nothing, CType(story.Category, Object), categoryInfo.Description)))
            End If

            'add to historic edit list
            Dim text As New Text.StringBuilder
            Dim bodyLength As Integer

            ' A blank body gives length 0; otherwise the length goes into the entry, e.g. a
            ' 1200-character body gives a Saved entry with 1200.
            If Not String.IsNullOrWhiteSpace(story.Body) Then
                'add length information to ensure any new bodies of text inserted will cause the story to show as edited
                bodyLength = story.Body.Length
            End If

            If isNew Then
                text.Append(String.Format(My.Resources.NewsResources.StoryEditHistoryEntryText, Localisation.My.Resources.GeneralResources.CreatedText, bodyLength))
            Else
                text.Append(String.Format(My.Resources.NewsResources.StoryEditHistoryEntryText, Localisation.My.Resources.GeneralResources.SavedText, bodyLength))
            End If

            ' The history entry is written for every successful save, new story or not.
            Await AddToEditHistoryAsync(NewsItemTypeEnum.Story, story.Reference, currentDate.ToUniversalTime, text.ToString)

            'set the last story update time
            Await SetLastItemFiledAsync(NewsItemTypeEnum.Story, currentDate)

            Dim currentUserInfo = CurrentUser

            'raise the save event
            RaiseEvent StoryWritten(Me, New UnitaryEventArgs(Of NewsItemBase)(story))

            ' On success the result holds the story's reference, which is also set on the object
            ' passed in.
            Return New IntegerResult(story.Reference)
        End Using

    End Function
#End Region

End Class
End Namespace
