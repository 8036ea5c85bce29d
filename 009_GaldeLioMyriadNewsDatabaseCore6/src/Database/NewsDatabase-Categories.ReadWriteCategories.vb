' Saves and loads the category trees for bulletins, stories and destinations, each of which is
' read from its own table. Writing checks the type and the list, then writes each category over
' one shared connection while collecting the written IDs. Only after every write succeeds does it
' pass those IDs to the delete step. Reading selects every row of the type's table and builds a
' tree under a synthetic root. The story methods pass CategoryTypeEnum.Story to the general ones,
' and failures come back as result objects instead of exceptions.
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources

Namespace Database

    Partial Public Class NewsDatabase
        Implements INewsDatabase


        Public Async Function WriteCategoriesAsync(catType As CategoryTypeEnum, categories As List(Of Category)) As Task(Of BooleanResult) Implements INewsDatabase.WriteCategoriesAsync

            ' Only Bulletin, Story and Destination pass; any other value fails before a connection
            ' is opened.
            If Not (catType = CategoryTypeEnum.Bulletin OrElse
                catType = CategoryTypeEnum.Story OrElse
                catType = CategoryTypeEnum.Destination) Then
                Return New BooleanResult(False, GeneralResources.InvalidCategoryTypeText)
            End If

            ' A null or empty list fails here without touching the database.
            If categories Is Nothing OrElse categories.Count = 0 Then
                Return New BooleanResult(False, GeneralResources.NoCategoriesText)
            End If

            ' This list is shared by every WriteCategoryAsync call below, which fill it, and it is
            ' then handed to DeleteCategoriesAsync.
            Dim doneIDs As New List(Of Integer)

            Try

                ' The Using block closes the connection on every exit, including the early returns
                ' inside the loop.
                Using sqlConn = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, True)

                    For Each category In categories
                        ' A failed write ends here, before the delete below, so no stored
                        ' category is removed for a tree that was not saved whole.
                        Dim writeResult = Await WriteCategoryAsync(sqlConn, catType, category, doneIDs)
                        If Not writeResult.Success Then Return writeResult
                    Next

                    ' The delete step runs on the same connection, and only once all the writes
                    ' have succeeded.
                    Dim deleteResult = Await DeleteCategoriesAsync(sqlConn, catType, doneIDs)
                    If Not deleteResult.Success Then Return deleteResult

                End Using


                Return New BooleanResult(True)

            Catch ex As Exception
                ' The exception is logged and returned as a failed result, so callers never see it
                ' thrown.
                AppendException2(ex)
                Return New BooleanResult(False, ex)
            End Try

        End Function

        Public Async Function ReadStoryCategoriesAsync() As Task(Of ObjectResult(Of List(Of Category))) Implements INewsDatabase.ReadStoryCategoriesAsync
            Return Await ReadCategoriesAsync(CategoryTypeEnum.Story)
        End Function

        Public Async Function WriteStoryCategoriesAsync(categories As List(Of Category)) As Task(Of BooleanResult) Implements INewsDatabase.WriteStoryCategoriesAsync
            Return Await WriteCategoriesAsync(CategoryTypeEnum.Story, categories)
        End Function


        Public Async Function ReadCategoriesAsync(catType As CategoryTypeEnum) As Task(Of ObjectResult(Of List(Of Category))) Implements INewsDatabase.ReadCategoriesAsync

            ' This is the same type check as the write path, so only these three types reach the
            ' table name in the query below.
            If Not (catType = CategoryTypeEnum.Bulletin OrElse
                catType = CategoryTypeEnum.Story OrElse
                catType = CategoryTypeEnum.Destination) Then
                Append2(DebugMode.Database, "Invalid Category Type")
                Return New ObjectResult(Of List(Of Category))(Nothing, GeneralResources.InvalidCategoryTypeText)
            End If

            Dim rootCategory As Category

            ' The root has reference 0, so it acts as the parent for top-level rows; the root
            ' itself is never returned.
            rootCategory = New Category With {
                .Reference = 0,
                .ParentReference = 0,
                .Description = ROOT_CATEGORY_DESC,
                .ForeColour = -1,
                .IsExpanded = True
            }

            Try

                Using sqlConn = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(_DatabaseName, True)

                    Using categoryTable As New DataTable
                        ' The table name comes from EnumDescription of the type.
                        Using sqlCmd As New SqlCommand($"SELECT * FROM {EnumDescription(catType)}", sqlConn)
                            categoryTable.Load(Await sqlCmd.ExecuteReaderAsync)
                        End Using

                        ' This builds the tree beneath the root, starting from parent reference 0.
                        FillCategoriesFromDataTableEx(categoryTable, rootCategory, 0, False)
                    End Using

                End Using

            Catch ex As Exception
                ReportError(
                  String.Format(DatabaseResources.ReadingValueCategoriesFromTheDatabaseErrorText, catType),
                  ex.Message, True)
                Return New ObjectResult(Of List(Of Category))(ex)
            End Try

            ' This returns the root's children, so callers receive the top-level categories with
            ' their subtrees.
            Return New ObjectResult(Of List(Of Category))(rootCategory.Categories.ToList)

        End Function

    End Class

End Namespace
