' Reads the news database settings and searches the Bulletins table. ReadDatabaseSettingsAsync
' loads the settings and attaches the HTML template files. It then caches the result in the shared
' _DatabaseSettings field. SearchNewsBulletinsAsync turns the search parameters into a
' parameterised SELECT and expands a category filter through the tree held in _BulletinCategories.
' It then adds sorting and paging and maps each row to a BulletinInfo. Both methods catch
' exceptions and return them inside their result object instead of throwing.
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Classes.Interface
Imports GaldeLio.MyriadCore6.Database
Imports GaldeLio.MyriadCore6.Databases.Mos
Imports GaldeLio.MyriadCore6.Exceptions
Imports GaldeLio.MyriadCore6.News
Imports GaldeLio.MyriadDatabaseCore6.Audio
Imports GaldeLio.MyriadDatabaseCore6.Integration
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Notifications
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.NewsItems
Imports GaldeLio.MyriadDatabaseCore6.Production
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Timers
Imports GaldeLio.MyriadCore6.Database.Databases
Imports NewsDatabaseTypes = GaldeLio.MyriadDatabaseCore6.News.Database

Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
    Implements INewsDatabase, INewsSr6, INotifyPropertyChanged

    Public Async Function ReadDatabaseSettingsAsync() As Task(Of ObjectResult(Of NewsDatabaseTypes.NewsDatabaseSettings)) Implements INewsDatabase.ReadDatabaseSettingsAsync
        Try
            Dim settings As NewsDatabaseTypes.NewsDatabaseSettings = Await ReadDatabaseSettingsInternalAsync()
            settings.HtmlTemplateFiles = ReadHtmlTemplateFiles(True)
            _DatabaseSettings = settings
        Catch ex As Exception
            ' On any failure the cache is cleared, so callers get a result wrapping Nothing rather
            ' than settings left over from an earlier read.
            _DatabaseSettings = Nothing
        End Try
        ' Built from the field rather than the local, so the success and failure paths share this
        ' one return.
        Return (New ObjectResult(Of NewsDatabaseTypes.NewsDatabaseSettings)(_DatabaseSettings))
    End Function

    Public Async Function SearchNewsBulletinsAsync(params As SearchStoriesParams) As Task(Of INewsDatabase.SearchNewsBulletinsResults) Implements INewsDatabase.SearchNewsBulletinsAsync
        Try
            ' The connection is disposed when the method returns, including the early return of
            ' results below.
            Using connection As SqlConnection = Await GetNewDbConnectionAsync()
                Dim results As New INewsDatabase.SearchNewsBulletinsResults With {.Result = New List(Of BulletinInfo)}
                Dim where As New List(Of String)
                Using int_command As SqlClient.SqlCommand = connection.CreateCommand

                    ' Query
                    int_command.CommandText = "SELECT "
                    int_command.CommandText &= " * FROM [Bulletins] "

                    ' Both date bounds are inclusive. Each value goes in as a parameter, so dates
                    ' never enter the SQL text.
                    If params.StartDateUtc IsNot Nothing Then
                        where.Add("([Created] >= @StartDate)")
                        int_command.Parameters.AddWithValue("@StartDate", params.StartDateUtc.Value)
                    End If
                    If params.EndDateUtc IsNot Nothing Then
                        where.Add("([Created] <= @EndDate)")
                        int_command.Parameters.AddWithValue("@EndDate", params.EndDateUtc.Value)
                    End If

                    If Not String.IsNullOrWhiteSpace(params.SearchQuery) Then
                        ' The title condition applies when no flags are set or Headline is among
                        ' them. The pattern wraps the text in %, so "fire" becomes "%fire%" and
                        ' matches anywhere in the title.
                        If params.SearchFlags = SearchFlagsEnum.None OrElse (params.SearchFlags And SearchFlagsEnum.Headline) <> 0 Then
                            where.Add("([Title] LIKE @Query)")
                        End If
                        int_command.Parameters.AddWithValue("@Query", "%" & params.SearchQuery & "%")
                    End If

                    If params.Category > 0 Then
                        Dim categories As New List(Of Integer)
                        Dim parent_category As Category = Nothing
                        ' A temporary root holding the top-level bulletin categories lets
                        ' FindCategory search the whole tree in one call.
                        Dim bulletin_category As New Category
                        bulletin_category.Categories.AddRange(_BulletinCategories)
                        Me.FindCategory(params.Category, bulletin_category, parent_category)
                        If parent_category IsNot Nothing Then
                            GetDescendantCategories(parent_category, categories)
                        End If
                        ' If the lookup yields no category or no descendants, the filter falls
                        ' back to the requested id alone.
                        If categories.Count = 0 Then
                            categories.Add(params.Category)
                        End If
                        ' Ids are written into the SQL text with invariant formatting. For
                        ' example, ids 3, 7 and 12 give "([Category] IN (3,7,12))".
                        where.Add(String.Format("([Category] IN ({0}))", Join(categories.Select(Function(c) ModGeneral.ToInvariantString(c)).ToArray, ",")))
                    End If

                    ' A nonzero count counts as True. All conditions must hold, since they are
                    ' joined with AND.
                    If where.Count Then
                        int_command.CommandText &= " WHERE " + Join(where.ToArray, " AND ")
                    End If

                    ' A sort order not listed here adds no ORDER BY clause.
                    Select Case params.SortOrder
                        Case SortOrderEnum.OldestFirst
                            int_command.CommandText &= " ORDER BY [Created] ASC"
                        Case SortOrderEnum.NewestFirst, SortOrderEnum.NewestMostRelevantFirst
                            int_command.CommandText &= " ORDER BY [Created] DESC"
                        Case SortOrderEnum.RecentlyModifiedFirst
                            int_command.CommandText &= " ORDER BY [LastModified] DESC"
                        Case SortOrderEnum.DateModifiedDescending
                            int_command.CommandText &= " ORDER BY [LastModified] DESC"
                        Case SortOrderEnum.TitleAscending
                            int_command.CommandText &= " ORDER BY [Title] ASC"
                    End Select

                    If params.MaxResults > 0 Then
                        ' Asks for one row more than the page size. With MaxResults 20, a 21st row
                        ' shows that another page exists.
                        int_command.CommandText &= " OFFSET @Offset ROWS FETCH NEXT (@MaxResults+1) ROWS ONLY"
                        int_command.Parameters.AddWithValue("@MaxResults", params.MaxResults)
                        int_command.Parameters.AddWithValue("@Offset", params.ResultsStartOffset)
                    End If

                    Using reader As SqlDataReader = Await DatabaseMethods.ExecuteReaderRetryAsync(int_command, 5, 250)
                        Do While Await reader.ReadAsync
                            ' Each column is read through SafeItem with a fallback value, such as
                            ' 0 for Reference or DateTime.MinValue for the dates.
                            Dim item As New BulletinInfo With {
                                .Reference = DatabaseMethods.SafeItem(Of Integer)(reader, "Reference", 0),
                                .Category = DatabaseMethods.SafeItem(Of Integer)(reader, "Category", 0),
                                .Title = DatabaseMethods.SafeItem(Of String)(reader, "Title", Nothing),
                                .CreatedDateUtc = DatabaseMethods.SafeItem(Of DateTime)(reader, "Created", DateTime.MinValue),
                                .LastModifiedDateUtc = DatabaseMethods.SafeItem(Of DateTime)(reader, "LastModified", DateTime.MinValue),
                                .IsLocked = DatabaseMethods.SafeItem(Of Boolean)(reader, "Locked", False)
                            }
                            results.Result.Add(item)
                        Loop
                    End Using
                    ' The offset is echoed back only when paging was requested. With MaxResults 20
                    ' and 21 rows read, the extra probe row is dropped and MoreResultsAvailable is
                    ' set.
                    If params.MaxResults > 0 Then
                        results.ResultsStartOffset = params.ResultsStartOffset
                        If results.Result.Count > params.MaxResults Then
                            results.Result.Remove(results.Result.Last)
                            results.MoreResultsAvailable = True
                        End If
                    End If

                End Using

                Return (results)
            End Using

        Catch ex As Exception
            ' Any exception, whether from opening the connection, building the query or reading
            ' rows, comes back as a result carrying that exception.
            Return (New INewsDatabase.SearchNewsBulletinsResults(ex))
        End Try

    End Function

End Class
End Namespace
