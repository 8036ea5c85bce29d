' Searches the Stories table and returns matching story summaries. SearchStoriesAsync builds one
' SELECT whose WHERE clause is assembled from whichever optional filters the params carry, then
' adds an ORDER BY for the chosen sort order. When paging is requested, it asks for one row more
' than needed so it can tell whether another page exists. Each row becomes a StoryInfo, including
' the media ids that a correlated subquery gathers as a comma-joined string. Exceptions are caught
' and returned inside a results object carrying the exception text, so callers must inspect the
' result rather than catch.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Transactions
Imports System.Web
Imports System.Windows
Imports System.Windows.Markup
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DatabaseMethods
Imports GaldeLio.Common6.File_Format_Conversion
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Database
Imports GaldeLio.Multimedia6
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports StoryMediaAttachment = GaldeLio.MyriadDatabaseCore6.News.Stories.StoryMediaAttachment
Namespace Database
Partial Public Class NewsDatabase
    Implements INotifyPropertyChanged, INewsDatabase


    Public Async Function SearchStoriesAsync(params As SearchStoriesParams) As Task(Of INewsDatabase.SearchNewsStoriesResults) Implements INewsDatabase.SearchStoriesAsync
        Try
            Console.WriteLine("{0} SearchStories: ResultsStartOffset:{1}, MaxResults: {2}",
                              Now, params.ResultsStartOffset, params.MaxResults)
            ' The connection and command are disposed when their Using blocks end, including when
            ' the function returns from inside them.
            Using con = Await GetNewDbConnectionAsync()
                Dim results As INewsDatabase.SearchNewsStoriesResults = Nothing
                Using cmd As SqlCommand = con.CreateCommand
                    'Get story info
                    cmd.Connection = con
                    cmd.CommandText = "SELECT "
                    ' STUFF over FOR XML PATH('') joins each StoryMedia id for the row with a
                    ' leading comma and then strips the first character, so ids 7 and 12 yield
                    ' "7,12". A story with no media rows gets NULL here.
                    cmd.CommandText &=
                        "Stories.Reference, Stories.Guid, Stories.Author, Stories.ApprovedBy, Stories.Used, Stories.Title, Stories.Category, Stories.HasHighlightWords, Stories.Priority, Stories.CreateDateUtc, Stories.LastModifiedUtc, Stories.Flags, 
        STUFF((SELECT ',' + CONVERT(nvarchar,StoryMedia.MediaId) 
				FROM StoryMedia 
				WHERE StoryReference=Stories.Reference 
				FOR XML PATH('')),1,1,'') Media
            FROM Stories"

                    ' Predicate fragments collected here are joined with And further down.
                    ' User-supplied values go in as SQL parameters; only the integer category ids
                    ' are written into the text.
                    Dim qParams = New List(Of String)
                    If params.StartDateUtc.HasValue Then
                        qParams.Add("([CreateDateUtc] >= @StartDate)")
                        cmd.Parameters.AddWithValue("@StartDate", params.StartDateUtc.Value)
                    End If
                    If params.EndDateUtc.HasValue Then
                        qParams.Add("([CreateDateUtc] <= @EndDate)")
                        cmd.Parameters.AddWithValue("@EndDate", params.EndDateUtc.Value)
                    End If

                    If Not String.IsNullOrWhiteSpace(params.SearchQuery) Then
                        Dim query = ""
                        ' A SearchFlags of 0 searches all four columns. Each selected column
                        ' appends a clause ending in " Or ", and the trailing " Or " is cut off
                        ' next. For example, TITLE plus BODY gives "(([Title] Like @Query) Or
                        ' ([Body] Like @Query))".
                        If params.SearchFlags = 0 OrElse (params.SearchFlags And SearchFlagsEnum.TITLE) Then query &= "([Title] Like @Query) Or "
                        If params.SearchFlags = 0 OrElse (params.SearchFlags And SearchFlagsEnum.AUTHOR) Then query &= "([Author] Like @Query) Or "
                        If params.SearchFlags = 0 OrElse (params.SearchFlags And SearchFlagsEnum.APPROVEDBY) Then query &= "([ApprovedBy] Like @Query) Or "
                        If params.SearchFlags = 0 OrElse (params.SearchFlags And SearchFlagsEnum.BODY) Then query &= "([Body] Like @Query) Or "
                        query = "(" & query.Substring(0, query.Length - " Or ".Length) & ")"
                        qParams.Add(query)
                        ' Surrounding the text with % turns each LIKE into a contains-match on any
                        ' part of the column.
                        cmd.Parameters.AddWithValue("@Query", "%" & params.SearchQuery & "%")
                    End If
                    If params.Category > 0 Then
                        Dim cats As List(Of Integer) = New List(Of Integer)
                        Dim selC As Category = Nothing
                        ' A temporary root Category holding the configured story categories lets
                        ' FindCategory search the whole tree. selC stays Nothing unless the id is
                        ' located there.
                        Dim cat As New Category
                        cat.Categories.AddRange(DatabaseSettings.StoryCategories)
                        FindCategory(params.Category, cat, selC)
                        'Get a list of all sub-categories if the selected category has children
                        If selC IsNot Nothing Then GetDescendantCategories(selC, cats)
                        'No children. The only category to search is the selected one
                        If cats.Count = 0 Then cats.Add(params.Category)
                        ' Ids are formatted with invariant culture and inlined, so categories 3, 5
                        ' and 9 become "([Category] IN (3,5,9))".
                        qParams.Add($"([Category] IN ({Join(cats.Select(Function(c) ToInvariantString(c)).ToArray(), ",")}))")
                    End If
                    ' This applies even when no category filter was given (Category 0), so
                    ' archived stories only appear when Archive itself is requested.
                    If params.Category <> Enums.StoryCategoryEnum.Archive Then
                        'Don't show any clipboard items in searches and whatnot...
                        qParams.Add($"([Category] <> {CStr(Enums.StoryCategoryEnum.Archive)})")
                    End If
                    If params.Priority > 0 Then
                        qParams.Add("([Priority] = @Prior)")
                        cmd.Parameters.AddWithValue("@Prior", params.Priority)
                    End If
                    ' A non-zero count converts to True. With no filters at all, the query has no
                    ' WHERE clause.
                    If qParams.Count Then
                        cmd.CommandText &= " WHERE " & Join(qParams.ToArray(), " And ")
                    End If

                    ' The BEST_MATCH orders sort by creation date, not by relevance. A SortOrder
                    ' matching no case adds no ORDER BY.
                    Select Case params.SortOrder
                        Case SortOrderEnum.BEST_MATCH_ASC
                            cmd.CommandText &= " ORDER BY [CreateDateUtc] ASC"
                        Case SortOrderEnum.BEST_MATCH_DESC
                            cmd.CommandText &= " ORDER BY [CreateDateUtc] DESC"
                        Case SortOrderEnum.MODIFIED_DATE_ASC
                            cmd.CommandText &= " ORDER BY [LastModifiedUtc] ASC"
                        Case SortOrderEnum.MODIFIED_DATE_DESC
                            cmd.CommandText &= " ORDER BY [LastModifiedUtc] DESC"
                        Case SortOrderEnum.TITLE
                            cmd.CommandText &= " ORDER BY [Title] ASC"
                        Case SortOrderEnum.PRIORITY_DATE
                            cmd.CommandText &= " ORDER BY [Priority] DESC,[CreateDateUtc] DESC"
                    End Select
                    If params.MaxResults > 0 Then
                        ' One extra row is fetched beyond MaxResults. With MaxResults 20 and
                        ' offset 40, rows 41 to 61 are requested (21 rows). A MaxResults of 0 or
                        ' less skips paging and returns every matching row.
                        cmd.CommandText &= " OFFSET @Offset  ROWS FETCH NEXT (@MaxResults+1) ROWS ONLY"
                        cmd.Parameters.AddWithValue("@MaxResults", params.MaxResults)
                        cmd.Parameters.AddWithValue("@Offset", params.ResultsStartOffset)
                    End If

                    results = New INewsDatabase.SearchNewsStoriesResults() With
                        {.Result = New List(Of StoryInfo)}
                    Using rdr = Await cmd.ExecuteReaderRetryAsync(5, 250)
                        While Await rdr.ReadAsync()
                            Dim s As New StoryInfo
                            With s
                                ' Each column is read through SafeItem with a typed fallback
                                ' (Guid.Empty, 0, False, DateTime.MinValue or Nothing) supplied
                                ' alongside the column name.
                                .GUID = SafeItem(Of Guid)(rdr, "Guid", Guid.Empty)
                                .Author = SafeItem(rdr, "Author", CType(Nothing, String))
                                .ApprovedBy = SafeItem(rdr, "ApprovedBy", CType(Nothing, String))
                                .Used = SafeItem(rdr, "Used", CType(Nothing, String))
                                .Title = SafeItem(rdr, "Title", CType(Nothing, String))
                                .Reference = SafeItem(Of Integer)(rdr, "Reference", 0)
                                .HasHighlightWords = SafeItem(Of Boolean)(rdr, "HasHighlightWords", False)
                                .Category = SafeItem(Of Integer)(rdr, "Category", 0)
                                .Priority = SafeItem(Of Integer)(rdr, "Priority", 0)
                                .CreatedDateUtc = SafeItem(Of DateTime)(rdr, "CreateDateUtc", DateTime.MinValue)
                                .LastModifiedDateUtc = SafeItem(Of DateTime)(rdr, "LastModifiedUtc", DateTime.MinValue)
                                .Flags = SafeItem(Of Integer)(rdr, "Flags", 0)
                                Dim media_strs = SafeItem(rdr, "Media", CType(Nothing, String))
                                ' VB string comparison treats Nothing as "", so this is True only
                                ' for a non-empty media list. Stories without media keep
                                ' MediaAttachments unset rather than getting an empty list.
                                If media_strs > "" Then
                                    .MediaAttachments = New List(Of StoryMediaAttachment)
                                    For Each str As String In Split(media_strs, ",")
                                        ' Val reads the leading number of each piece, and pieces
                                        ' that don't give a positive id are skipped. "7,12"
                                        ' produces attachments 7 and 12.
                                        If Val(str) > 0 Then
                                            .MediaAttachments.Add(New StoryMediaAttachment With
                                                                      {.MediaId = Val(str)})
                                        End If
                                    Next
                                End If
                                ' The story is left unmarked as edited only after all fields have
                                ' been filled from the row.
                                .IsEdited = False

                            End With
                            results.Result.Add(s)
                        End While
                    End Using

                    If params.MaxResults > 0 Then 'We forced +1 to MaxResults. This is to check if more items are available.
                        results.ResultsStartOffset = params.ResultsStartOffset
                        ' Getting more than MaxResults rows means the extra row arrived. Dropping
                        ' that last row restores the page size and flags that a further page
                        ' exists. With fewer rows, MoreResultsAvailable keeps its default.
                        If results.Result.Count > params.MaxResults Then
                            results.Result.Remove(results.Result.Last)
                            results.MoreResultsAvailable = True
                        End If
                    End If
                End Using
                Return results
            End Using
        Catch ex As Exception
            ' On failure, the results carry Nothing plus the full exception text instead of a
            ' list, and no partial results are returned.
            Return New INewsDatabase.SearchNewsStoriesResults(Nothing, ex.ToString)
        End Try
    End Function

End Class
End Namespace
