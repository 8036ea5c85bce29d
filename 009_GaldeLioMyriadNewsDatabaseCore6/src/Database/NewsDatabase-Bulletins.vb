' Builds and runs a filtered, sorted, paged SQL query over the Bulletins table and turns each row
' into a BulletinInfo. It also writes category icon images from the application's merged resources
' out as PNG files. The search assembles WHERE conditions and their parameters from the search
' parameters, widens a category filter to that category's descendants, and asks for one row more
' than a page so the caller can tell whether another page exists. Search failures come back inside
' the result object rather than as exceptions. The icon export skips icons already present in the
' target folder and ignores per-image and per-dictionary errors.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports GaldeLio.Common6.DatabaseMethods
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Bulletins
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.Util
Imports CompressionMode = System.IO.Compression.CompressionMode


Namespace Database
Partial Public Class NewsDatabase

    Implements System.ComponentModel.INotifyPropertyChanged, INewsDatabase

#Region " Bulletins "

#Region " Search "

    ''' <summary>
    ''' Each optional filter adds one condition string and its parameter, so with no filters set
    ''' every bulletin is selected.
    ''' </summary>
    Public Async Function SearchNewsBulletinsAsync(params As MyriadDatabaseCore6.News.Stories.SearchStoriesParams) As Task(Of INewsDatabase.SearchNewsBulletinsResults) Implements INewsDatabase.SearchNewsBulletinsAsync
        Try
            Using cn As SqlConnection = Await GetNewDbConnectionAsync()
                Dim result As New INewsDatabase.SearchNewsBulletinsResults With {.Result = New List(Of BulletinInfo)}
                Dim conditions As New List(Of String)
                Using cmd As SqlCommand = cn.CreateCommand
                    cmd.CommandText = "SELECT "
                    cmd.CommandText &= " * FROM [Bulletins] "
                    If params.StartDateUtc IsNot Nothing Then
                        conditions.Add("([CreatedUtc] >= @StartDate)")
                        ' ToUniversalTime converts a value whose Kind is Unspecified as if it were
                        ' local time, and leaves a value already marked UTC unchanged.
                        cmd.Parameters.AddWithValue("@StartDate", params.StartDateUtc.Value.ToUniversalTime())
                    End If
                    If params.EndDateUtc IsNot Nothing Then
                        conditions.Add("([CreatedUtc] <= @EndDate)")
                        cmd.Parameters.AddWithValue("@EndDate", params.EndDateUtc.Value.ToUniversalTime())
                    End If
                    If Not String.IsNullOrWhiteSpace(params.SearchQuery) Then
                        If params.SearchFlags = MyriadDatabaseCore6.News.Stories.SearchFlagsEnum.None OrElse (params.SearchFlags And MyriadDatabaseCore6.News.Stories.SearchFlagsEnum.BulletinName) <> 0 Then
                            conditions.Add("([Title] LIKE @Query)")
                        End If
                        ' Wrapping the query in % lets LIKE match it anywhere in the title, e.g.
                        ' "storm" becomes "%storm%".
                        cmd.Parameters.AddWithValue("@Query", "%" & params.SearchQuery & "%")
                    End If
                    If params.Category > 0 Then
                        Dim categories As New List(Of Integer)
                        Dim parentCategory As Category = Nothing
                        Dim newsCats As New Category
                        ' A temporary root holding the configured bulletin categories gives
                        ' FindCategory a single tree to search.
                        newsCats.Categories.AddRange(DatabaseSettings.BulletinCategories)
                        Me.FindCategory(params.Category, newsCats, parentCategory)
                        If parentCategory IsNot Nothing Then
                            GetDescendantCategories(parentCategory, categories)
                        End If
                        ' If no descendants were collected, the filter falls back to the requested
                        ' id alone, e.g. Category 7 with nothing found gives "([Category] IN
                        ' (7))".
                        If categories.Count = 0 Then
                            categories.Add(params.Category)
                        End If
                        ' The ids are integers formatted through ToInvariantString and joined with
                        ' commas straight into the IN list, not passed as parameters.
                        conditions.Add($"([Category] IN ({Join(categories.Select(Function(c) ModGeneral.ToInvariantString(c)).ToArray, ",")}))")
                    End If
                    If conditions.Count <> 0 Then
                        cmd.CommandText &= " WHERE " & Join(conditions.ToArray, " AND ")
                    End If
                    Select Case params.SortOrder
                        Case MyriadDatabaseCore6.News.Stories.SortOrderEnum.CreatedAscending
                            cmd.CommandText &= " ORDER BY [CreatedUtc] ASC"
                        ' Unknown shares the newest-first ordering, so an unset sort order lists
                        ' the most recently created bulletins first.
                        Case MyriadDatabaseCore6.News.Stories.SortOrderEnum.CreatedDescending, MyriadDatabaseCore6.News.Stories.SortOrderEnum.Unknown
                            cmd.CommandText &= " ORDER BY [CreatedUtc] DESC"
                        Case MyriadDatabaseCore6.News.Stories.SortOrderEnum.ModifiedAscending
                            cmd.CommandText &= " ORDER BY [LastModifiedUtc] ASC"
                        Case MyriadDatabaseCore6.News.Stories.SortOrderEnum.ModifiedDescending
                            cmd.CommandText &= " ORDER BY [LastModifiedUtc] DESC"
                        Case MyriadDatabaseCore6.News.Stories.SortOrderEnum.TitleAscending
                            cmd.CommandText &= " ORDER BY [Title] ASC"
                    End Select
                    ' SQL Server accepts OFFSET ... FETCH only after an ORDER BY, which the Select
                    ' Case above supplies for the sort orders it lists. Example: MaxResults 20
                    ' with offset 40 skips 40 rows and fetches up to 21.
                    If params.MaxResults > 0 Then
                        ' We fetch 1 more row than we actually want to display, so that we know
                        ' to display the "Next/More" buttons.
                        cmd.CommandText &= " OFFSET @Offset ROWS FETCH NEXT (@MaxResults+1) ROWS ONLY"
                        cmd.Parameters.AddWithValue("@MaxResults", params.MaxResults)
                        cmd.Parameters.AddWithValue("@Offset", params.ResultsStartOffset)
                    End If
                    Using rd As SqlDataReader = Await ExecuteReaderRetryAsync(cmd, 5, 250)
                        While Await rd.ReadAsync
                            Dim item As New BulletinInfo With {
                                .Reference = SafeItem(Of Integer)(rd, "Reference", 0),
                                .Category = SafeItem(Of Integer)(rd, "Category", 0),
                                .Title = SafeItem(Of String)(rd, "Title", Nothing),
                                .CreatedDateUtc = SafeItem(Of DateTime)(rd, "CreatedUtc", DateTime.MinValue),
                                .LastModifiedDateUtc = SafeItem(Of DateTime)(rd, "LastModifiedUtc", DateTime.MinValue),
                                .IsLocked = SafeItem(Of Boolean)(rd, "Locked", Nothing)
                                }
                            result.Result.Add(item)
                        End While
                    End Using
                    If params.MaxResults > 0 Then
                        result.ResultsStartOffset = params.ResultsStartOffset
                        ' Getting MaxResults+1 rows shows that a further page exists; the extra
                        ' row is dropped so the caller sees exactly MaxResults items, e.g. 21 rows
                        ' for a page of 20 leaves 20 and sets MoreResultsAvailable.
                        If result.Result.Count > params.MaxResults Then
                            result.Result.Remove(result.Result.Last)
                            result.MoreResultsAvailable = True
                        End If
                    End If
                End Using
                Return result
            End Using
        Catch ex As Exception
            ' Connection, query and reading errors are all returned inside a result built from the
            ' exception instead of being thrown.
            Return New INewsDatabase.SearchNewsBulletinsResults(ex)
        End Try
    End Function

#End Region

#End Region

#Region " Category Icons "

    ''' <summary>Export the category icons into the specified folder.</summary>
    ''' <param name="imagesDir">The folder in which to save the exported images.</param>
    Public Shared Async Function ExportNewsCategoryIconsToFolder(imagesDir As String) As Task

        ' Nothing else is awaited, so the whole export runs synchronously on the calling thread.
        Await Task.CompletedTask

        ' The file list is read once before the loop, so icons written during this run are not
        ' added to it; a later duplicate key is stopped by CreateNew failing instead.
        Dim existingPngFiles As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(imagesDir,
             FileIO.SearchOption.SearchTopLevelOnly, "*.png")

        ' Search all the merged resource dictionaries, in order to find the image
        ' resources.
        For Each dictionary As ResourceDictionary In Application.Current.Resources.MergedDictionaries

            Try
                ' Only dictionaries whose source path contains "ImageResources" are scanned, and
                ' in them only keys starting with "INewsDatabase_Category_"; under Option Compare
                ' Text the file-name check below ignores case.
                If Not dictionary.Source.OriginalString.Contains("ImageResources") Then Continue For
                ' Get a list of images resources.
                Dim imageKeys As List(Of Object) = dictionary.Keys.Cast(Of Object) _
                    .Where(Function(key As Object) key.ToString.StartsWith("INewsDatabase_Category_")) _
                    .Distinct.ToList

                ' Export all of the images.
                For Each key As String In imageKeys
                    ' Check the file name doesn't already exist (possible duplicate).
                    If existingPngFiles.Any(Function(s As String) Path _
                        .GetFileNameWithoutExtension(s) = key) Then Continue For
                    Try
                        ' Save the image to disk.
                        Dim image As Imaging.BitmapImage = CType(dictionary(key), Imaging.BitmapImage)
                        Dim pngEncoder As New Imaging.PngBitmapEncoder
                        pngEncoder.Frames.Add(Imaging.BitmapFrame.Create(image))
                        ' FileMode.CreateNew throws if the file already exists, so an existing PNG
                        ' is never overwritten.
                        Using fs As New FileStream(Path.Combine(imagesDir, key & ".png"), FileMode.CreateNew)
                            pngEncoder.Save(fs)
                        End Using
                    Catch ex As Exception
                        ' Suppress any error.
                    End Try
                Next

            Catch ex As Exception
                ' Suppress any error.
            End Try

        Next

    End Function


#End Region

End Class
End Namespace
