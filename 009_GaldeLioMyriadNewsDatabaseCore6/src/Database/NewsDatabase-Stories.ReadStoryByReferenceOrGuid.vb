' Loads a single story from the Stories table and then fills in its image attachments and media
' attachments, using one connection for all three queries. The row is found by reference number
' when that is positive, and by GUID otherwise. Media attachment rows are enriched through a
' separate media lookup with duration, display title, artist and a content-exists check. Any
' exception is caught and returned inside the ObjectResult rather than thrown. A story that is not
' found gives a result holding Nothing.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Security
Imports GaldeLio.Common6
Imports GaldeLio.Common6.SystemCore
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Playout
Imports GaldeLio.MyriadDatabaseCore6.News.Sources
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.RelatedToGlitzCatlist
Imports GaldeLio.MyriadNewsDatabaseCore6.Database
Imports GaldeLio.SystemCore6

Namespace Database
Partial Public Class NewsDatabase

    Private Async Function PrvReadStoryAsync(reference As Integer, guid As Guid) As Task(Of ObjectResult(Of Story))
        Dim loadedStory As Story = Nothing
        Try
            Using dbConnection = Await GetNewDbConnectionAsync()
                Dim sql As String = "SELECT * FROM [Stories] "
                If reference > 0 Then
                    sql &= " WHERE Reference = @ID"
                Else
                    sql &= " WHERE Guid = @Guid"
                End If

                Using command As New SqlCommand(sql, dbConnection)
                    If reference > 0 Then
                        command.Parameters.AddWithValue("@ID", reference)
                    Else
                        command.Parameters.AddWithValue("@GUID", guid)
                    End If
                    ' All three queries in this method use the same retry arguments.
                    Using reader = Await ExecuteReaderRetryAsync(command, 5, 250)
                        ' Only the first matching row is read. With no row, loadedStory stays
                        ' Nothing and the early return below is taken.
                        If Await reader.ReadAsync Then
                            ' Inside this VB object initializer, defaults such as .GUID and .Title
                            ' refer to the new Story's own current values, so a null column keeps
                            ' whatever the constructor set. Several column names differ from their
                            ' properties: CreateDateUtc, LastModifiedUtc and KillDateUtc feed
                            ' CreatedDateUtc, LastModifiedDateUtc and DeleteDateUtc.
                            loadedStory = New Story With
                                {
                                    .Reference = SafeItem(Of Integer)(reader, "Reference", 0),
                                    .GUID = SafeItem(Of Guid)(reader, "GUID", .GUID),
                                    .SourceReference = SafeItem(Of Integer)(reader, "SourceReference", 0),
                                    .CreatedDateUtc = SafeItem(Of DateTime)(reader, "CreateDateUtc", DateTime.MinValue),
                                    .Category = SafeItem(Of Integer)(reader, "Category", 0),
                                    .Priority = SafeItem(Of Integer)(reader, "Priority", 0),
                                    .HasHighlightWords = SafeItem(Of Boolean)(reader, "HasHighlightWords", False),
                                    .Flags = SafeItem(Of StoryInfo.StoryFlagsEnum)(reader, "Flags", StoryInfo.StoryFlagsEnum.None),
                                    .Title = SafeItem(reader, "Title", .Title),
                                    .Author = SafeItem(reader, "Author", .Author),
                                    .ApprovedBy = SafeItem(reader, "ApprovedBy", .ApprovedBy),
                                    .Used = SafeItem(reader, "Used", .Used),
                                    .HyperLink = SafeItem(reader, "Hyperlink", ""),
                                    .Body = SafeItem(reader, "Body", ""),
                                    .BodyShort = SafeItem(reader, "BodyShort", ""),
                                    .WebTitle = SafeItem(reader, "WebTitle", ""),
                                    .WebSubTitle = SafeItem(reader, "WebSubTitle", ""),
                                    .WebBody = SafeItem(reader, "WebBody", ""),
                                    .WebBodyShort = SafeItem(reader, "WebBodyShort", ""),
                                    .DabBody = SafeItem(reader, "DABBody", ""),
                                    .OutCue = SafeItem(reader, "OutCue", ""),
                                    .Cut = SafeItem(reader, "Cut", ""),
                                    .OriginalAudioFile = SafeItem(reader, "OriginalAudioFile", ""),
                                    .ExternalReference = SafeItem(reader, "ExternalReference", ""),
                                    .Notes = SafeItem(reader, "Notes", ""),
                                    .LastModifiedDateUtc = SafeItem(reader, "LastModifiedUtc", Nothing),
                                    .StartDateUtc = SafeItem(Of DateTime)(reader, "StartDateUtc", DateTime.MinValue),
                                    .EndDateUtc = SafeItem(Of DateTime)(reader, "EndDateUtc", DateTime.MinValue),
                                    .DeleteDateUtc = SafeItem(Of DateTime)(reader, "KillDateUtc", DateTime.MinValue)
                                }
                        End If
                    End Using
                End Using

                ' A missing story is a success result containing Nothing. The attachment queries,
                ' WordsPerMinute and the IsEdited reset are all skipped.
                If loadedStory Is Nothing Then Return New ObjectResult(Of Story)(loadedStory)

                'New Stuff for loading attachments
                Using command As New SqlCommand("SELECT * FROM [StoryAttachments] WHERE [StoryReference] = @ID ORDER BY [Position]", dbConnection)
                    ' Attachments are keyed on the loaded story's reference, so a story found by
                    ' GUID still gets its attachments.
                    command.Parameters.AddWithValue("@ID", If(loadedStory Is Nothing, reference, loadedStory.Reference))

                    Using reader = Await ExecuteReaderRetryAsync(command, 5, 250)
                        ' ORDER BY Position means attachments are added in position order.
                        While Await reader.ReadAsync
                            loadedStory.AddExistingAttachment(SafeItem(reader, "ImageFilename", ""))
                        End While
                    End Using
                End Using

                ' Media rows are loaded in position order. They are then enriched from the media
                ' store within the same reader scope.
                Using command As New SqlCommand("SELECT * FROM [StoryMedia] WHERE [StoryReference] = @ID ORDER BY [Position]", dbConnection)
                    command.Parameters.AddWithValue("@ID", If(loadedStory Is Nothing, reference, loadedStory.Reference))
                    Using reader = Await ExecuteReaderRetryAsync(command, 5, 250)
                        While Await reader.ReadAsync
                            loadedStory.MediaAttachments.Add(New StoryMediaAttachment With
                                                       {
                                                           .StoryReference = SafeItem(Of Integer)(reader, "StoryReference", 0),
                                                           .Position = SafeItem(Of Integer)(reader, "Position", 0),
                                                           .MediaId = SafeItem(Of Integer)(reader, "MediaId", 0),
                                                           .Reference = SafeItem(Of Integer)(reader, "Reference", 0)
                                                       })
                        End While

                        ' Distinct makes the lookup fetch each media item only once, even when
                        ' several attachments share the same MediaId.
                        Dim mediaIds = loadedStory.MediaAttachments.Select(Function(item) item.MediaId).Distinct.ToList
                        Dim res = Await MyriadDatabase.Media.ReadItemsAsync(mediaIds, 0, False, MediaItemAdditionalInfoEnum.None)
                        ' If the lookup returns nothing, the attachments keep only the four fields
                        ' read from StoryMedia.
                        If res?.Result IsNot Nothing Then
                            For Each media As StoryMediaAttachment In loadedStory.MediaAttachments
                                ' Each attachment is matched to the first returned item whose
                                ' Reference equals its MediaId. Attachments with no match are left
                                ' unenriched.
                                Dim mi = res.Result.Where(Function(item) item.Reference = media.MediaId).FirstOrDefault
                                If mi IsNot Nothing Then
                                    media.Duration = mi.MediaLength.Length
                                    ' VB treats a Nothing string as "" here, so both an empty and
                                    ' a Nothing DisplayAs fall back to ItemTitle. The same applies
                                    ' to DisplayBy and ArtistNames on the next line.
                                    media.Title = If(mi.DisplayAs > "", mi.DisplayAs, mi.ItemTitle)
                                    media.Artist = If(mi.DisplayBy > "", mi.DisplayBy, mi.ArtistNames)
                                    ' CheckContentExists runs before ContentExists is read, so
                                    ' MediaExists reflects that check. MediaExists is True only
                                    ' when the result is OK.
                                    mi.CheckContentExists()
                                    media.MediaExists = mi.ContentExists = ContentExistsEnum.OK
                                End If
                            Next
                        End If
                    End Using
                End Using

                ' Every loaded story takes its WordsPerMinute from the current database settings,
                ' not from the row.
                loadedStory.WordsPerMinute = DatabaseSettings.ReadWordsPerMinute
            End Using
            ' This is cleared last, after every property and attachment has been set, so the
            ' returned story starts out unedited.
            If loadedStory IsNot Nothing Then loadedStory.IsEdited = False

        Catch ex As Exception
            ' Any failure, including one in the attachment or media queries, discards the partly
            ' loaded story and returns the exception instead.
            Return New ObjectResult(Of Story)(ex)
        End Try
        Return New ObjectResult(Of Story)(loadedStory)
    End Function

End Class
End Namespace
