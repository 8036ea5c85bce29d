' Searches news stories by building one parameterized SQL query over the Stories table from the
' search parameters and mapping each row to a StoryInfo. Filters are collected as separate clauses
' in a list and joined with And, then sorting and optional OFFSET/FETCH paging are appended before
' the query runs. When paging is on, one extra row is fetched to set MoreResultsAvailable. Any
' exception is returned inside the result object rather than thrown to the caller.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Database


Namespace LegacyMyriad4
    Partial Public Class MyriadNewsDatabase4
        Implements INewsDatabase, INewsSr6, System.ComponentModel.INotifyPropertyChanged


        ''' <summary>
        ''' Builds the SQL text step by step on one command, in a fixed order: select, WHERE, ORDER
        ''' BY, then paging. SQL requires that order, so a new clause must go in the matching stage.
        ''' </summary>
        Public Async Function SearchStoriesAsync(params As News.Stories.SearchStoriesParams) As Task(Of INewsDatabase.SearchNewsStoriesResults) Implements INewsDatabase.SearchStoriesAsync
            Try
                Console.WriteLine("{0} SearchStories: ResultsStartOffset:{1}, MaxResults: {2}", Now, params.ResultsStartOffset, params.MaxResults)
                Using cn = Await GetNewDbConnectionAsync()
                    Dim rtn As INewsDatabase.SearchNewsStoriesResults = Nothing
                    Using cmd As SqlClient.SqlCommand = cn.CreateCommand()
                        cmd.Connection = cn
                        cmd.CommandText = "SELECT "
                        ' The correlated subquery joins every HDReference of the story's
                        ' StoriesAudio rows, each with a leading comma, and STUFF removes the
                        ' first character. For example, audio rows 12 and 7 give a Media column of
                        ' "12,7", and a story with no audio gives NULL.
                        cmd.CommandText &= "Stories.Reference, Stories.Guid, Stories.Author, Stories.ApprovedBy, Stories.Used, Stories.Title, Stories.Category, Stories.HasHighlightWords, Stories.Priority, Stories.Created, Stories.LastModified, Stories.Flags, 
        STUFF((SELECT ',' + StoriesAudio.HDReference 
				FROM StoriesAudio 
				WHERE StoryReference=Stories.Reference 
				FOR XML PATH('')),1,1,'') Media
            FROM Stories"
                        ' Each filter adds one bracketed clause here and, where needed, its own
                        ' parameter on the command. An empty list means no WHERE clause is written
                        ' at all.
                        Dim WhereParamsList As New List(Of String)
                        If params.StartDateUtc.HasValue Then
                            WhereParamsList.Add("([Created] >= @StartDate)")
                            cmd.Parameters.AddWithValue("@StartDate", params.StartDateUtc.Value)
                        End If
                        If params.EndDateUtc.HasValue Then
                            WhereParamsList.Add("([Created] <= @EndDate)")
                            cmd.Parameters.AddWithValue("@EndDate", params.EndDateUtc.Value)
                        End If
                        Dim qry As String
                        If Not String.IsNullOrWhiteSpace(params.SearchQuery) Then
                            qry = ""
                            ' A SearchFlags value of None searches all four columns; otherwise
                            ' only the columns whose bits are set are searched.
                            If params.SearchFlags = News.Stories.SearchFlagsEnum.None OrElse (params.SearchFlags And News.Stories.SearchFlagsEnum.StoryTitle) Then qry &= "([Title] Like @Query) Or "
                            If params.SearchFlags = News.Stories.SearchFlagsEnum.None OrElse (params.SearchFlags And News.Stories.SearchFlagsEnum.Author) Then qry &= "([Author] Like @Query) Or "
                            If params.SearchFlags = News.Stories.SearchFlagsEnum.None OrElse (params.SearchFlags And News.Stories.SearchFlagsEnum.ApprovedBy) Then qry &= "([ApprovedBy] Like @Query) Or "
                            If params.SearchFlags = News.Stories.SearchFlagsEnum.None OrElse (params.SearchFlags And News.Stories.SearchFlagsEnum.Body) Then qry &= "([Body] Like @Query) Or "
                            ' Each clause ends with " Or ", so the trailing one is cut off before
                            ' wrapping the group. For Title and Author this gives "(([Title] Like
                            ' @Query) Or ([Author] Like @Query))".
                            qry = "(" & qry.Substring(0, qry.Length - (" Or ".Length)) & ")"
                            WhereParamsList.Add(qry)
                            ' The query text is wrapped in % wildcards, so it matches anywhere in
                            ' the column as a substring.
                            cmd.Parameters.AddWithValue("@Query", "%" & params.SearchQuery & "%")
                        End If
                        ' The requested category is searched for inside a wrapper Category holding
                        ' _StoryCategories. If it is found, GetDescendantCategories fills
                        ' CategoryList. If the list stays empty, the filter falls back to the
                        ' requested id alone. The ids are written into the SQL as
                        ' invariant-culture literals, not as parameters.
                        If params.Category > 0 Then
                            Dim CategoryList As New List(Of Integer)
                            Dim CategoryFound As Category = Nothing
                            Dim localCategoryList As New Category
                            localCategoryList.Categories.AddRange(_StoryCategories)
                            FindCategory(params.Category, localCategoryList, CategoryFound)
                            If CategoryFound IsNot Nothing Then
                                GetDescendantCategories(CategoryFound, CategoryList)
                            End If
                            If CategoryList.Count = 0 Then CategoryList.Add(params.Category)
                            WhereParamsList.Add($"([Category] IN ({Join(CategoryList.Select(Function(c) ModGeneral.ToInvariantString(c)).ToArray, ",")}))")
                        End If
                        ' Unless Archive itself was asked for, this exclusion is added on top of
                        ' any category filter.
                        If params.Category <> News.Enums.StoryCategoryEnum.Archive Then
                            '\\ Always ignore Signal Events
                            WhereParamsList.Add($"([Category] <> {CStr(News.Enums.StoryCategoryEnum.Archive)})")
                        End If
                        If params.Priority > 0 Then
                            WhereParamsList.Add("([Priority] = @Prior)")
                            cmd.Parameters.AddWithValue("@Prior", params.Priority)
                        End If
                        ' Join with " And " means every collected clause must hold for a row to be
                        ' returned.
                        If WhereParamsList.Count Then
                            cmd.CommandText &= " WHERE " & Join(WhereParamsList.ToArray, " And ")
                        End If
                        ' A SortOrder value matching none of these cases adds no ORDER BY.
                        Select Case params.SortOrder
                            Case News.Stories.SortOrderEnum.CreationAsc
                                cmd.CommandText &= " ORDER BY [Created] ASC"
                            Case News.Stories.SortOrderEnum.CreationDesc
                                cmd.CommandText &= " ORDER BY [Created] DESC"
                            Case News.Stories.SortOrderEnum.LastModifiedAsc
                                cmd.CommandText &= " ORDER BY [LastModified] ASC"
                            Case News.Stories.SortOrderEnum.LastModifiedDesc
                                cmd.CommandText &= " ORDER BY [LastModified] DESC"
                            Case News.Stories.SortOrderEnum.TitleAsc
                                cmd.CommandText &= " ORDER BY [Title] ASC"
                            Case News.Stories.SortOrderEnum.PriorDesc
                                cmd.CommandText &= " ORDER BY [Priority] DESC,[Created] DESC"
                        End Select
                        ' For example, MaxResults 20 and ResultsStartOffset 40 skip 40 rows and
                        ' fetch up to 21. A MaxResults of zero or less adds no paging and returns
                        ' every matching row.
                        If params.MaxResults > 0 Then
                            '\\ Ask for one result more than we need, so we can tell if there are More Results to read
                            cmd.CommandText &= " OFFSET @Offset  ROWS FETCH NEXT (@MaxResults+1) ROWS ONLY"
                            cmd.Parameters.AddWithValue("@MaxResults", params.MaxResults)
                            cmd.Parameters.AddWithValue("@Offset", params.ResultsStartOffset)
                        End If
                        ' The result list is created before reading, so a query with no matches
                        ' returns an empty list, not Nothing.
                        rtn = New INewsDatabase.SearchNewsStoriesResults With {.Result = New List(Of News.Stories.StoryInfo)}
                        ' The reader is opened through ExecuteReaderRetryAsync with the arguments
                        ' 5 and 250, and it is disposed before the paging check below runs.
                        Using dr As SqlClient.SqlDataReader = Await cmd.ExecuteReaderRetryAsync(5, 250)
                            Do While Await dr.ReadAsync
                                Dim t As New News.Stories.StoryInfo
                                With t
                                    ' Each column is read through SafeItem with a fallback value,
                                    ' so a missing or null column yields Nothing, 0, False or
                                    ' DateTime.MinValue instead of an error.
                                    .GUID = dr.SafeItem(Of Guid)("Guid", Nothing)
                                    .Author = dr.SafeItem(Of String)("Author", Nothing)
                                    .ApprovedBy = dr.SafeItem(Of String)("ApprovedBy", Nothing)
                                    .Used = dr.SafeItem(Of String)("Used", Nothing)
                                    .Title = dr.SafeItem(Of String)("Title", Nothing)
                                    .Reference = dr.SafeItem(Of Integer)("Reference", 0)
                                    .HasHighlightWords = dr.SafeItem(Of Boolean)("HasHighlightWords", False)
                                    .Category = dr.SafeItem(Of Integer)("Category", 0)
                                    .Priority = dr.SafeItem(Of Integer)("Priority", 0)
                                    .CreatedDateUtc = dr.SafeItem(Of DateTime)("Created", DateTime.MinValue)
                                    .LastModifiedDateUtc = dr.SafeItem(Of DateTime)("LastModified", DateTime.MinValue)
                                    .Flags = CType(dr.SafeItem(Of Integer)("Flags", 0), News.Stories.StoryInfo.StoryFlagsEnum)
                                    Dim MediaString As String = dr.SafeItem(Of String)("Media", Nothing)
                                    ' VB string comparison treats Nothing as empty, so a story
                                    ' without audio leaves MediaAttachments unset. For "12,0,7",
                                    ' Val gives 12, 0 and 7, and only 12 and 7 are added because
                                    ' zero or non-numeric parts are skipped.
                                    If MediaString > "" Then
                                        .MediaAttachments = New List(Of News.Stories.StoryMediaAttachment)
                                        For Each s As String In Split(MediaString, ",")
                                            If Val(s) > 0 Then
                                                .MediaAttachments.Add(New News.Stories.StoryMediaAttachment With {.MediaId = CInt(Val(s))})
                                            End If
                                        Next
                                    End If
                                    ' Stories loaded from the database start with IsEdited set to
                                    ' False.
                                    .IsEdited = False
                                End With
                                rtn.Result.Add(t)
                            Loop
                        End Using
                        ' The offset is echoed back only when paging was requested. Getting more
                        ' rows than MaxResults proves the extra row exists, so it is dropped and
                        ' MoreResultsAvailable is set; 21 rows for a MaxResults of 20 returns 20.
                        If params.MaxResults > 0 Then
                            rtn.ResultsStartOffset = params.ResultsStartOffset
                            If rtn.Result.Count > params.MaxResults Then
                                rtn.Result.Remove(rtn.Result.Last)
                                rtn.MoreResultsAvailable = True
                            End If
                        End If
                    End Using
                    Return rtn
                End Using
            Catch ex As Exception
                ' Errors from the connection, the query or the row mapping are all caught here and
                ' returned through the result's exception constructor, so callers must check the
                ' result rather than rely on an exception.
                Return New INewsDatabase.SearchNewsStoriesResults(ex)
            End Try
        End Function

    End Class

End Namespace
