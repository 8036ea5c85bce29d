' Stores a tree of bulletin categories and reads a story's edit history, both in the same partial
' database class. WriteBulletinCategoriesAsync opens one connection and walks each top-level
' category depth-first through WriteBulletinCategoryAsync, which upserts a row and records its
' Reference in a shared ID list. AllCategoriesRecorded then checks that list against the whole
' tree. Only if every ID is present are the stale rows deleted. ReadStoryEditHistoryAsync is
' independent: it runs one query and maps its rows into EditHistoryItem objects.
#If MYRIAD Then
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadMediaEngineCore6.News
Imports GaldeLio.Multimedia6

Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
    Implements INewsDatabase
    Implements INewsSr6

#Region "Bulletin Categories"

    Public Async Function WriteBulletinCategoriesAsync(categories As List(Of Category)) As Task(Of BooleanResult) Implements INewsDatabase.WriteBulletinCategoriesAsync

        ' A null or empty list returns False before any database work, so an empty call can never
        ' empty the BulletinCategories table.
        If categories Is Nothing OrElse categories.Count = 0 Then Return New BooleanResult(False)

        Using brdebug("")
            Try
                ' The recursive writers share this list and append IDs in pre-order. For top A (1)
                ' with child B (2), then top C (3), the list ends as 1,2,3 and idString as
                ' "1,2,3".
                Dim existingCatIDs As New List(Of Integer)
                ' This one connection carries every upsert and the final delete, and it is
                ' disposed when this block exits, including on an exception.
                Using conn = Await GetNewDbConnectionAsync()

                    'cycle top level categories (recursively)
                    For Each category In categories
                        ' Each result is ignored, so a failed category does not stop the others.
                        ' A failed category's ID is never recorded, so any missing ID skips the
                        ' delete below and returns False.
                        Dim res = Await WriteBulletinCategoryAsync(conn, category, existingCatIDs)
                    Next

                    ' With A (1) holding B (2), plus C (3), a failed write of B leaves the IDs at
                    ' 1,3. The check then returns False at B, so no row is deleted.
                    If Not AllCategoriesRecorded(categories, existingCatIDs) Then Return New BooleanResult(False)

                    'option to check for unused categories and remove - NOTE: do not apply this unless you are certain
                    'that all categories are being written, in fact, the snenfullconfigurationasynv for the arrowcast
                    'server never writes bulletin categories and in most setups they have been used to reuser/cut stories
                    Dim idString = Join(New List(Of String)(existingCatIDs.Select(Function(id) CStr(id))).ToArray(), ",")
                    ' Only categories written in this call, or still referenced by a bulletin,
                    ' survive. Every category was written before this runs, so idString is not
                    ' empty. If any [Bulletins].[Category] is NULL,
                    ' the subquery's NOT IN matches nothing and no rows are deleted.
                    Dim queryString As String = $"DELETE FROM [BulletinCategories] WHERE [ItemNumber] NOT IN ({idString}) AND [ItemNumber] NOT IN (SELECT DISTINCT [Category] FROM [Bulletins])"
                    Using cmd As New SqlCommand(queryString, conn)
                        ' This call uses the same 5 and 250 arguments as the other database calls
                        ' in this file.
                        Await DatabaseMethods.ExecuteNonQueryRetryAsync(cmd, 5, 250)
                    End Using

                End Using

                ' True here means every category in the tree was written and the delete finished.
                Return New BooleanResult(True)
            Catch ex As Exception
                brdebug.AppendException(ex)
                ' An exception from opening the connection or running the delete becomes a failure
                ' result carrying that exception, rather than being rethrown.
                Return New BooleanResult(ex)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Upserts one category, then recurses into its children on the same connection. Its own result
    ''' reports only this category's write, because the children's results are discarded.
    ''' </summary>
    Private Async Function WriteBulletinCategoryAsync(conn As SqlConnection, cat As Category, existingCatIDs As List(Of Integer)) As Task(Of BooleanResult)

        Using brdebug("")
            Try

                ' IF EXISTS picks UPDATE or INSERT keyed on ItemNumber, so writing the same tree
                ' twice updates the rows rather than duplicating them.
                Dim queryString As String = "IF EXISTS(SELECT [ItemNumber] FROM [BulletinCategories] WHERE [ItemNumber] = @ItemNumber)
                UPDATE [BulletinCategories] SET ParentItemNumber = @ParentItemNumber,
                                             SortKey = @SortKey,
                                             Description = @Description,
                                             BackColour = @BackColour,
                                             ForeColour = @ForeColour,
                                             KillHours = @KillHours,
                                             UserLong = @UserLong,
                                             IconReference = @IconReference WHERE [ItemNumber] = @ItemNumber 
            ELSE 
            INSERT INTO [BulletinCategories] (ItemNumber, ParentItemNumber, SortKey, Description, BackColour, ForeColour, KillHours, UserLong, IconReference)
                                            VALUES 
                                            (@ItemNumber, @ParentItemNumber, @SortKey, @Description, @BackColour, @ForeColour, @KillHours, @UserLong, @IconReference);"

                Using writeCmd As New SqlCommand(queryString, conn)
                    With writeCmd.Parameters
                        ' Reference is used both as the row key and as the value added to
                        ' existingCatIDs, which is what the delete and AllCategoriesRecorded
                        ' compare against.
                        .AddWithValue("@ItemNumber", cat.Reference)
                        .AddWithValue("@ParentItemNumber", cat.ParentReference)
                        .AddWithValue("@SortKey", cat.SortKey)
                        .AddWithValue("@Description", cat.Description)
                        .AddWithValue("@BackColour", cat.BackColour)
                        .AddWithValue("@ForeColour", cat.ForeColour)
                        .AddWithValue("@KillHours", cat.KillHours)
                        .AddWithValue("@UserLong", cat.UserLong)
                        .AddWithValue("@IconReference", cat.IconReference)
                    End With
                    Await DatabaseMethods.ExecuteNonQueryRetryAsync(writeCmd, 5, 250)
                End Using

                ' This runs only after the upsert succeeds. If the write throws, the Catch returns
                ' first, so neither this ID nor any descendant's ID gets recorded.
                existingCatIDs.Add(cat.Reference)

                For Each childCat In cat.Categories
                    Dim res = Await WriteBulletinCategoryAsync(conn, childCat, existingCatIDs)
                Next

            Catch ex As Exception
                Return New BooleanResult(ex)
            End Try
        End Using

        ' True is returned even when a child write failed. That failure shows up only as a missing
        ' ID for the caller's check.
        Return New BooleanResult(True)

    End Function

    ''' <summary>
    ''' Recursively confirms that every category in the tree, at any depth, has its Reference in
    ''' ids. It stops at the first one missing.
    ''' </summary>
    Private Function AllCategoriesRecorded(cats As IEnumerable(Of Category), ids As List(Of Integer)) As Boolean
        For Each c In cats
            If Not ids.Contains(c.Reference) Then Return False
            ' A category whose Categories is Nothing counts as a leaf here, so it is not descended
            ' into.
            If c.Categories IsNot Nothing AndAlso Not AllCategoriesRecorded(c.Categories, ids) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the story's EditHistory rows, filtered by story reference and a fixed item type,
    ''' ordered oldest first by ActionDate.
    ''' </summary>
    Public Async Function ReadStoryEditHistoryAsync(storyReference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem))) Implements INewsDatabase.ReadStoryEditHistoryAsync

        Dim entries As New List(Of EditHistoryItem)

        Try
            Using conn = Await GetNewDbConnectionAsync()
                ' The story reference is passed as a parameter, while the item-type value is
                ' interpolated into the SQL text as a literal.
                Dim queryString = $"SELECT [ActionDate],[LoginName],[ComputerName],[Notes] FROM [EditHistory] WHERE [ItemReference] = @StoryRef AND [ItemType] = {41} ORDER BY [ActionDate]"
                Using cmd As New SqlCommand(queryString, conn)
                    cmd.Parameters.AddWithValue("@StoryRef", storyReference)
                    Using reader = Await DatabaseMethods.ExecuteReaderRetryAsync(cmd, 5, 250)
                        Do While Await reader.ReadAsync()
                            ' Each column goes through SafeItem with a Nothing default. If that
                            ' default reaches CDate, the timestamp becomes the default Date value.
                            Dim entry As New EditHistoryItem With {
                                .TimestampUtc = CDate(DatabaseMethods.SafeItem(reader, "ActionDate", Nothing)),
                                .LoginName = DatabaseMethods.SafeItem(reader, "LoginName", Nothing),
                                .LocationName = DatabaseMethods.SafeItem(reader, "ComputerName", Nothing),
                                .Notes = DatabaseMethods.SafeItem(reader, "Notes", Nothing)
                            }
                            entries.Add(entry)
                        Loop
                    End Using
                End Using
            End Using

            ' A story with no history produces a successful result holding an empty list, not a
            ' failure.
            Return New ObjectResult(Of List(Of EditHistoryItem))(entries)
        Catch ex As Exception
            ' Any failure, including one partway through reading, returns only the exception, and
            ' any rows already read are dropped.
            Return New ObjectResult(Of List(Of EditHistoryItem))(ex)
        End Try

    End Function

#End Region

End Class
End Namespace
#End If
