' Searches the edit history log with optional filters, and reads a story's media attachments
' together with details from the media library. SearchNewsStoriesEditHistoryAsync builds its SQL
' in pieces: an optional TOP limit, a left join to Stories for titles, a WHERE clause made from
' whichever filters are set, and date ordering. It then maps each row to an EditHistoryItem.
' ReadStoryMediaAttachmentsAsync uses a connection from the caller to read one story's attachment
' rows. It then fetches their media items in a single batch and copies each item's length, display
' text and content status onto the matching attachment.
Imports GaldeLio.Common6
Imports System.Web
Imports Newtonsoft.Json
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database

Namespace LegacyMyriad4
    Partial Public Class MyriadNewsDatabase4
        Implements INewsDatabase, INewsSr6


        ''' <summary>
        ''' Never throws to the caller: success returns the list wrapped in an ObjectResult, and any
        ''' exception, including connection or SQL failures, comes back wrapped in the same result
        ''' type instead.
        ''' </summary>
        Public Async Function SearchNewsStoriesEditHistoryAsync(params As SearchNewsEditHistoryParams) As Task(Of ObjectResult(Of List(Of EditHistoryItem))) Implements INewsDatabase.SearchNewsStoriesEditHistoryAsync
            Try


                Dim items As List(Of EditHistoryItem) = Nothing
                Dim lCriteria As New List(Of String)


                Using conn As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()


                    Using cmd As SqlClient.SqlCommand = conn.CreateCommand

                        cmd.Connection = conn

                        cmd.CommandText = "SELECT "


                        ' A MaxResults of zero or less means no limit; 50 gives "SELECT  TOP 50
                        ' [EditHistory].*, ...".
                        If params.MaxResults > 0 Then

                            cmd.CommandText &= String.Format(" TOP {0}", params.MaxResults)

                        End If


                        ' The left join keeps history rows that have no matching story, whose
                        ' TITLE is then NULL. The ItemType condition stops a non-story item from
                        ' taking the title of a story that shares its reference number.
                        cmd.CommandText &= $" [EditHistory].*, [Stories].[Title] AS TITLE 
                                        FROM [EditHistory] LEFT JOIN [Stories] ON [EditHistory].ItemReference = [Stories].[Reference] AND [EditHistory].[ItemType] = {Val(Enums.NewsItemTypeEnum.Story)} "


                        If params.StartDateUtc IsNot Nothing Then
                            ' Mindful of the rule which says ALWAYS filter date in searches, based on an underlying index

                            lCriteria.Add("([ActionDate] >= @StartDate)")
                            cmd.Parameters.AddWithValue("@StartDate", params.StartDateUtc.Value)

                        End If

                        If params.EndDateUtc IsNot Nothing Then
                            ' Mindful of the rule which says ALWAYS filter date in searches, based on an underlying index

                            lCriteria.Add("([ActionDate] <= @EndDate)")
                            cmd.Parameters.AddWithValue("@EndDate", params.EndDateUtc.Value)

                        End If

                        If params.ItemType IsNot Nothing Then

                            lCriteria.Add("([EditHistory].[ItemType] = @ItemType)")
                            cmd.Parameters.AddWithValue("@ItemType", params.ItemType)

                        End If


                        ' The location and login values are passed without wildcards, so LIKE only
                        ' matches the whole value unless the caller includes % or _ itself.
                        If Not String.IsNullOrWhiteSpace(params.LocationName) Then

                            lCriteria.Add("([ComputerName] LIKE @Location)")
                            cmd.Parameters.AddWithValue("@Location", params.LocationName)

                        End If

                        If Not String.IsNullOrWhiteSpace(params.LoginName) Then

                            lCriteria.Add("([LoginName] LIKE @Login)")
                            cmd.Parameters.AddWithValue("@Login", params.LoginName)

                        End If

                        If Not String.IsNullOrWhiteSpace(params.Notes) Then

                            lCriteria.Add("([EditHistory].[Notes] LIKE @Notes)")
                            ' Unlike the other text filters, notes are wrapped in %, so "draft"
                            ' matches any note containing that word.
                            cmd.Parameters.AddWithValue("@Notes", $"%{params.Notes}%")

                        End If

                        ' Each filter that is set must hold. With no filters set, every history
                        ' row is returned, subject only to TOP.
                        If lCriteria.Count <> 0 Then

                            ' Add all criteria to the statement
                            cmd.CommandText &= " WHERE " & Join(lCriteria.ToArray, " And ")

                        End If

                        ' Ascending order puts the oldest rows first, so with TOP 50 the result is
                        ' the earliest 50 matches, not the latest.
                        cmd.CommandText &= " ORDER BY [ActionDate]"


                        items = New List(Of EditHistoryItem)

                        Using reader As SqlClient.SqlDataReader = Await _
                                GaldeLio.Common6.DatabaseMethods.ExecuteReaderRetryAsync(cmd, 5, 250)

                            While Await reader.ReadAsync()

                                Dim i As New EditHistoryItem

                                i.TimestampUtc = DatabaseMethods.SafeItem(reader, "ActionDate", Nothing)
                                i.LocationName = DatabaseMethods.SafeItem(reader, "ComputerName", Nothing)
                                i.LoginName = DatabaseMethods.SafeItem(reader, "LoginName", Nothing)
                                i.ItemType = DatabaseMethods.SafeItem(reader, "ItemType", Nothing)
                                ' Title comes from the joined Stories row, so rows that do not
                                ' refer to a story get the default instead.
                                i.ItemTitle = DatabaseMethods.SafeItem(reader, "Title", Nothing)
                                i.Notes = DatabaseMethods.SafeItem(reader, "Notes", Nothing)
                                items.Add(i)

                            End While


                        End Using


                    End Using

                End Using




                Dim result As New ObjectResult(Of List(Of EditHistoryItem))(items)

                Return result
            Catch ex As Exception
                Return New ObjectResult(Of List(Of EditHistoryItem))(ex)

            End Try

        End Function

        ''' <summary>
        ''' The caller owns the connection and must pass it open; it is not disposed here. The media
        ''' details come through MyriadDatabase.Media, not through this connection.
        ''' </summary>
        Private Async Function ReadStoryMediaAttachmentsAsync(conn As SqlClient.SqlConnection, storyReference As Integer) As Task(Of List(Of Stories.StoryMediaAttachment))

            Dim items As New List(Of Stories.StoryMediaAttachment)

            Using cmd As New SqlClient.SqlCommand("SELECT * FROM [StoriesAudio] WHERE [StoryReference] = @StoryRef",
                                                  conn)

                cmd.Parameters.AddWithValue(
                    "@StoryRef", storyReference)

                Using reader As SqlClient.SqlDataReader = Await _
                    DatabaseMethods.ExecuteReaderRetryAsync(cmd, 5, 250)


                    While Await reader.ReadAsync
                        Dim item As New Stories.StoryMediaAttachment

                        With item

                            .StoryReference = storyReference
                            .Position = DatabaseMethods.SafeItem(Of Integer)(reader, "Position", 0)
                            ' A missing or NULL HDReference gives a MediaId of 0, and the lookup
                            ' below will try to match that id.
                            .MediaId = DatabaseMethods.SafeItem(Of Integer)(reader, "HDReference", 0)

                        End With

                        items.Add(item)

                    End While

                    ' A story with no attachments skips the media library call and returns an
                    ' empty list.
                    If items.Count > 0 Then
                        ' Read the related media items

                        Dim mediaIds As List(Of Integer) = items.Select(Function(item) item.MediaId).Distinct.ToList
                        Dim mediaItemsResult As ObjectResult(Of List(Of MediaItem)) =
                            Await MyriadDatabase.Media.ReadItemsAsync(mediaIds, 0, False, MyriadCore6.MediaItemAdditionalInfoEnum.All)

                        ' If the batch read fails or returns no list, the attachments still come
                        ' back, but with only reference, position and media id set.
                        If mediaItemsResult?.Result IsNot Nothing Then
                            For Each item In items
                                ' Attempt to locate associated media item
                                Dim mediaItem As MyriadMediaEngineCore6.MediaItem =
                                    mediaItemsResult.Result.Where(Function(x) x.Id = item.MediaId).FirstOrDefault

                                If mediaItem IsNot Nothing Then
                                    ' We found the media attachment

                                    With item
                                        ' Set the length of the attachment (this saves having to set the media item in the DTO)
                                        .Duration = mediaItem.MediaLength.Length

                                        ' The comparison > "" holds for any non-empty string. So
                                        ' DisplayAs is used when it has text, and ItemTitle
                                        ' otherwise; the artist line falls back from DisplayBy to
                                        ' ArtistNames the same way.
                                        .Title = If(mediaItem.DisplayAs > "", mediaItem.DisplayAs, mediaItem.ItemTitle)
                                        .Artist = If(mediaItem.DisplayBy > "", mediaItem.DisplayBy, mediaItem.ArtistNames)

                                        ' If the browse directories are not mapped, this does nothing
                                        mediaItem.CheckContentExists()

                                        ' MediaExists is true only when the check above reported
                                        ' Exists; any other status, including an unchecked one,
                                        ' gives false.
                                        .MediaExists = (mediaItem.ContentExists = MyriadCore6.ContentExistsEnum.Exists)

                                    End With

                                End If


                            Next

                        End If

                    End If


                End Using

            End Using

            ' Attachments keep the order the rows were read in; the query has no ORDER BY, so they
            ' are not sorted by Position.
            Return items

        End Function


    End Class

End Namespace
