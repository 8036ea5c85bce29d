' Saves a tree of story categories to the StoryCategories table and removes rows that are no
' longer wanted. WriteStoryCategoriesAsync opens one connection and passes it, with a shared list
' of IDs, to WriteStoryCategoryAsync. That method upserts each category and then walks its
' sub-categories depth first, adding each ID it writes to the list. The caller then checks the
' list against the input and deletes rows whose IDs were not written and that no story still uses.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Database

Namespace LegacyMyriad4
	Partial Public Class MyriadNewsDatabase4
		Implements INewsDatabase, INewsSr6, INotifyPropertyChanged

#Region "Functions"

        Public Async Function WriteStoryCategoriesAsync(categories As List(Of Category)) As Task(Of BooleanResult) Implements INewsDatabase.WriteStoryCategoriesAsync
            ' A null or empty list fails here, before any logging or connection, so the delete
            ' below never runs with an empty ID list.
            If categories Is Nothing OrElse categories.Count = 0 Then Return New BooleanResult(False, New ArgumentException("categories"))
            ___BRDebug.EnterMethod2(DebugMode.Database, "", "WriteStoryCategoriesAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Legacy\MyriadNewsDatabase4.vb", 1846)
            Dim catIDs As New List(Of Integer)
            Dim sql As String
            Try
                Using conn As SqlConnection = Await GetNewDbConnectionAsync()
                    For Each cat As Category In categories
                        ' The per-category result is not inspected here. A write that throws only
                        ' shows up as its ID, and the IDs of its unwritten descendants, being
                        ' absent from catIDs.
                        Await WriteStoryCategoryAsync(conn, cat, catIDs)
                    Next
                    ' Returning here leaves the delete unrun, so stale rows remain while some rows
                    ' may already have been upserted.
                    If Not AllCategoriesRecorded(categories, catIDs) Then Return New BooleanResult(False, New InvalidOperationException("categories"))

                    ' For example, written IDs 3, 7 and 12 give "3,7,12" for the NOT IN clause.
                    Dim idList As String = Join(New List(Of String)(catIDs.Select(Function(id As Integer) CStr(id))).ToArray(), ",")
                    ' A row survives if it was written in this call or if any Stories row still
                    ' refers to it through Category. For example, an obsolete category 9 that a
                    ' story still uses is kept.
                    sql = String.Format("DELETE FROM [StoryCategories] WHERE [ItemNumber] NOT IN ({0}) AND [ItemNumber] NOT IN (SELECT DISTINCT [Category] FROM [Stories])", idList)
                    Using cmd As SqlCommand = New SqlCommand(sql, conn)
                        Await DatabaseMethods.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                    End Using
                End Using

                Return New BooleanResult(True)
            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
                ' Any exception, including from opening the connection, comes back as a failed
                ' result rather than being rethrown. The Finally block logs the exit on every
                ' path.
                Return New BooleanResult(ex)
            Finally
                ___BRDebug.ExitMethod2(DebugMode.Database, "", "WriteStoryCategoriesAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Legacy\MyriadNewsDatabase4.vb", 1875)
            End Try
        End Function

        Private Async Function WriteStoryCategoryAsync(conn As SqlConnection, cat As Category, catIDs As List(Of Integer)) As Task(Of BooleanResult)
            ___BRDebug.EnterMethod2(DebugMode.Database, "", "WriteStoryCategoryAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Legacy\MyriadNewsDatabase4.vb", 1882)
            Try
                ' This upserts by ItemNumber. IDENTITY_INSERT is switched on only around the
                ' insert so that the row keeps the caller's Reference as its ItemNumber instead of
                ' a generated one. DefaultCategoryKey is written only on insert; updates leave it
                ' unchanged.
                Using cmd As SqlCommand = New SqlCommand("IF EXISTS(SELECT [ItemNumber] FROM [StoryCategories] WHERE [ItemNumber] = @ItemNumber)
                UPDATE [StoryCategories] SET ParentItemNumber = @ParentItemNumber,
                                             SortKey = @SortKey,
                                             Description = @Description,
                                             BackColour = @BackColour,
                                             ForeColour = @ForeColour,
                                             KillHours = @KillHours,
                                             UserLong = @UserLong,
                                             IconReference = @IconReference WHERE [ItemNumber] = @ItemNumber 
            ELSE 
            BEGIN
            SET IDENTITY_INSERT [StoryCategories] ON;
            INSERT INTO [StoryCategories] (ItemNumber, ParentItemNumber, DefaultCategoryKey, SortKey, Description, BackColour, ForeColour, KillHours, UserLong, IconReference)
                                            VALUES 
                                            (@ItemNumber, @ParentItemNumber, @DefaultCategoryKey, @SortKey, @Description, @BackColour, @ForeColour, @KillHours, @UserLong, @IconReference);
            SET IDENTITY_INSERT [StoryCategories] OFF;
            END", conn)
                    With cmd.Parameters
                        .AddWithValue("@ItemNumber", cat.Reference)
                        .AddWithValue("@DefaultCategoryKey", cat.DefaultCategoryKey)
                        .AddWithValue("@ParentItemNumber", cat.ParentReference)
                        .AddWithValue("@SortKey", cat.SortKey)
                        .AddWithValue("@Description", cat.Description)
                        .AddWithValue("@BackColour", cat.BackColour)
                        .AddWithValue("@ForeColour", cat.ForeColour)
                        .AddWithValue("@KillHours", cat.KillHours)
                        .AddWithValue("@UserLong", cat.UserLong)
                        .AddWithValue("@IconReference", cat.IconReference)
                    End With

                    Await DatabaseMethods.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                End Using

                ' The ID is recorded only after this category's own write has succeeded.
                catIDs.Add(cat.Reference)
                ' Children are written after their parent, in list order.
                For Each subCat As Category In cat.Categories
                    ' An exception in a child returns from that child's call. Its sibling
                    ' subtrees, and the caller's remaining work, still carry on.
                    Await WriteStoryCategoryAsync(conn, subCat, catIDs)
                Next
            Catch ex As Exception
                ' Returning from Catch skips the recursion for the rest of this subtree, so none
                ' of those IDs are added to catIDs.
                Return New BooleanResult(ex)
            Finally
                ___BRDebug.ExitMethod2(DebugMode.Database, "", "WriteStoryCategoryAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Legacy\MyriadNewsDatabase4.vb", 1926)
            End Try

            Return New BooleanResult(True)
        End Function

#End Region
	End Class
End Namespace
