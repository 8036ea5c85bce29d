' Reads a story's summary details and its edit history from the news SQL database for the
' NewsDatabase partial class. Each method opens its own connection from GetNewDbConnectionAsync
' and runs one parameterised query through ExecuteReaderRetryAsync. Columns are mapped with
' SafeItem defaults. ReadStoryInfoAsync finds a story either by numeric reference or by GUID.
' ReadStoryEditHistoryAsync wraps its list, or the caught exception, in an ObjectResult.
Imports GaldeLio.Common6

Namespace Database
Partial Public Class NewsDatabase

    Private Async Function ReadStoryInfoAsync(reference As Int32, guid As Guid) As Task(Of MyriadDatabaseCore6.News.Stories.StoryInfo)

        ' Created up front and always returned, so callers get this object with its initial values
        ' when no row is read.
        Dim info As New MyriadDatabaseCore6.News.Stories.StoryInfo

        Dim sQuery = "SELECT [Reference],[GUID],[Author],[ApprovedBy],[Used],[Title],[Category],[CreateDateUtc],[LastModifiedUtc] FROM [Stories]"
        ' A positive reference takes priority, and zero or below falls back to the GUID, so
        ' reference 0 with a GUID searches by GUID.
        If reference > 0 Then

            sQuery &= " WHERE Reference = @StoryRef"

        Else

            sQuery &= " WHERE Guid = @Guid"

        End If

        Try

            Using cn = Await GetNewDbConnectionAsync(),
                  cm As New SqlClient.SqlCommand(sQuery, cn)

                ' This must make the same choice as the WHERE clause above, so the parameter added
                ' matches the placeholder in the query.
                If reference > 0 Then

                    cm.Parameters.AddWithValue("@StoryRef", reference)

                Else

                    cm.Parameters.AddWithValue("@GUID", guid)

                End If

                Using dr = Await cm.ExecuteReaderRetryAsync(5, 250)

                    ' Only the first matching row is mapped into info.
                    If Await dr.ReadAsync Then

                        info.Reference = dr.SafeItem("Reference", 0)
                        info.Author = dr.SafeItem("Author", Nothing)
                        info.ApprovedBy = dr.SafeItem("ApprovedBy", Nothing)
                        info.Used = dr.SafeItem("Used", Nothing)
                        info.Title = dr.SafeItem("Title", Nothing)
                        info.Category = dr.SafeItem("Category", 1)

                        ' One timestamp is taken so that both dates fall back to the same instant
                        ' when their columns are null.
                        Dim d As DateTime = DateTime.UtcNow
                        info.CreatedDateUtc = dr.SafeItem("CreateDateUtc", d)
                        info.LastModifiedDateUtc = dr.SafeItem("LastModifiedUtc", d)

                    End If

                End Using

            End Using

        Catch ex As Exception
            'we don't do anything - ignore error
        End Try

        Return info

    End Function

    Public Async Function ReadStoryEditHistoryAsync(storyReference As Int32) As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.News.EditHistoryItem))) Implements MyriadDatabaseCore6.News.Database.INewsDatabase.ReadStoryEditHistoryAsync

        Dim info As New List(Of MyriadDatabaseCore6.News.EditHistoryItem)

        Try

            Using cn = Await GetNewDbConnectionAsync(),
                  cm As New SqlClient.SqlCommand(String.Format("SELECT [ActionDateUtc],[LoginName],[ComputerName],[Notes] FROM [EditHistory]" &
                                                               " WHERE [ItemReference] = @StoryRef AND [ItemType] = {0}" &
                                                               " ORDER BY [ActionDateUtc]", 41), cn)

                cm.Parameters.AddWithValue("@StoryRef", storyReference)

                Using dr = Await cm.ExecuteReaderRetryAsync(5, 250)

                    Do While Await dr.ReadAsync

                        Dim theEdit As New GaldeLio.MyriadDatabaseCore6.News.EditHistoryItem With {
                            .TimestampUtc = CDate(dr.SafeItem("ActionDateUtc", Nothing)),
                            .LoginName = dr.SafeItem("LoginName", Nothing),
                            .LocationName = dr.SafeItem("ComputerName", Nothing),
                            .Notes = dr.SafeItem("Notes", Nothing)
                        }

                        info.Add(theEdit)

                    Loop

                End Using

            End Using

            ' A story with no history rows still succeeds, with an empty list.
            Return New ObjectResult(Of List(Of MyriadDatabaseCore6.News.EditHistoryItem))(info)

        Catch ex As Exception

            ' Any failure, even part way through reading, discards the rows already read and
            ' returns the exception instead.
            Return New ObjectResult(Of List(Of MyriadDatabaseCore6.News.EditHistoryItem))(ex)

        End Try

    End Function

End Class
End Namespace
