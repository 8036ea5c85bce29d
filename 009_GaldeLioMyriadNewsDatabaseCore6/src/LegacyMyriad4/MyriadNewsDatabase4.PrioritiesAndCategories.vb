' Saves the story priority list back to a SQL table and reads the story and bulletin category
' tables into category trees. WriteStoryPrioritiesAsync inserts new priorities, updates edited
' ones and then deletes every table row whose ID is not in the list. Each read method loads a
' whole table into a DataTable and passes it to a fill helper under a freshly made root category.
' It then caches the root's child list in a field, which is set to Nothing on failure. Each method
' opens and disposes its own connection.
Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.Common6.XmlSerialisation
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Classes
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Encoding
Imports System.Transactions
Imports System.Web.HttpUtility
Imports System.Xml.Serialization
Imports System.Data
Imports GaldeLio.Common6.SqlTools6.Methods
Imports FluentFTP
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.IDirectory6
Imports GaldeLio.MyriadCore6.Database
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadMediaEngineCore6
Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
    Implements News.Database.INewsDatabase, INewsSr6, INotifyPropertyChanged

#Region "Category - Story Priorities"

    Public Async Function WriteStoryPrioritiesAsync(priorities As List(Of News.Database.Category)) As Task(Of BooleanResult)

        ' Collects the IDs of all priorities in the list, as strings, to build the NOT IN clause
        ' of the final delete.
        Dim objDBs As New List(Of String)
        Try
            Using objDB As SqlConnection = Await GetNewDbConnectionAsync().ConfigureAwait(False)
                For Each objPriority In priorities

                    If objPriority.IsEdited Then
                        ' A Reference of zero or less marks a priority that has no row yet, so it
                        ' is inserted rather than updated.
                        If objPriority.Reference <= 0 Then
                            ' SCOPE_IDENTITY in the same batch returns the identity of the row
                            ' just inserted, so ExecuteScalar yields the new ID.
                            Using objAddCommand = New SqlCommand("INSERT INTO [StoryPriorities] ([Description],BackColour) VALUES (@Description,@BackColour);SELECT SCOPE_IDENTITY()", objDB)
                                objAddCommand.Parameters.AddWithValue("@Description", objPriority.Description)
                                objAddCommand.Parameters.AddWithValue("@BackColour", objPriority.BackColour)

                                Dim objResult = Await DatabaseMethods.ExecuteScalarRetryAsync(objAddCommand, 5, 250).ConfigureAwait(False)
                                ' Writing the new ID back means the delete below keeps this row,
                                ' and a later save updates it instead of inserting it again.
                                objPriority.Reference = CInt(objResult)
                            End Using
                        Else
                            Using objUpdateCommand = New SqlCommand("UPDATE [StoryPriorities] SET Description = @Description, BackColour = @BackColour WHERE [ID] = @ID", objDB)
                                objUpdateCommand.Parameters.AddWithValue("@ID", objPriority.Reference)
                                objUpdateCommand.Parameters.AddWithValue("@Description", objPriority.Description)
                                objUpdateCommand.Parameters.AddWithValue("@BackColour", objPriority.BackColour)
                                Await DatabaseMethods.ExecuteNonQueryRetryAsync(objUpdateCommand, 5, 250).ConfigureAwait(False)

                            End Using
                        End If
                    End If
                    ' Every priority in the list keeps its row, edited or not.
                    objDBs.Add(CStr(objPriority.Reference))
                Next

                ' Runs only after every insert and update, so newly assigned IDs are in the list.
                ' For example, priorities with IDs 2 and 5 give "NOT IN (2,5)", which removes
                ' every other row. The values are integers taken from Reference.
                Using objDeleteCommand = New SqlCommand($"DELETE FROM [StoryPriorities] WHERE [ID] NOT IN ({Join(objDBs.ToArray, ",")})", objDB)
                    Await DatabaseMethods.ExecuteNonQueryRetryAsync(objDeleteCommand, 5, 250).ConfigureAwait(False)
                End Using
            End Using

            ' Reached only if every command succeeded.
            Return New BooleanResult(True)

        Catch ex As Exception
            ' No transaction wraps the commands, so rows written before the failure stay written.
            ' The caller gets the exception in the result.
            AppendException(ex)
            Return New BooleanResult(ex)
        End Try

    End Function
#End Region

#Region "Category - Stories"

    ''' <summary>
    ''' Reads Story Categories
    ''' </summary>
    ''' <returns></returns>
    Public Async Function ReadStoryCategoriesAsync() As Task(Of ObjectResult(Of List(Of News.Database.Category))) Implements INewsDatabase.ReadStoryCategoriesAsync

        'Create root category
        Dim objRoot As New News.Database.Category With {.Description = NewsCoreShared.ROOT_CATEGORY_DESC, .IsExpanded = True}
        Try
            Using objDB As SqlConnection = Await GetNewDbConnectionAsync().ConfigureAwait(False)
                Using objtable As New DataTable
                    Using cmd As New SqlCommand("SELECT * FROM [StoryCategories]", objDB)
                        ' Load pulls every row from the reader into the table before the command
                        ' is disposed.
                        objtable.Load(Await cmd.ExecuteReaderAsync().ConfigureAwait(False))
                    End Using

                    ' The helper builds the category tree beneath objRoot. Only the root's
                    ' children are kept; the root itself is never returned.
                    FillNewsStoryCategoriesFromv4DataTableEx(objtable, objRoot, 0, False)
                End Using
            End Using

            ' Caches the tree so other members can use the last successful read.
            _StoryCategories = objRoot.Categories
        Catch ex As Exception
            ' Clears the cache on failure so a stale tree is not left behind.
            _StoryCategories = Nothing
            Return New ObjectResult(Of List(Of News.Database.Category))(ex)
        End Try

        Return New ObjectResult(Of List(Of News.Database.Category))(_StoryCategories)
    End Function

#End Region

#Region "Category - Bulletins"

    ''' <summary>
    ''' Reads Bulletin Categories
    ''' </summary>
    ''' <returns></returns>
    Friend Async Function ReadBulletinCategoriesAsync() As Task(Of ObjectResult(Of List(Of News.Database.Category))) Implements INewsDatabase.ReadBulletinCategoriesAsync

        'Create root category
        Dim objRoot As New News.Database.Category With {.Description = NewsCoreShared.ROOT_CATEGORY_DESC, .IsExpanded = True}
        Try
            Using objDB As SqlConnection = Await GetNewDbConnectionAsync().ConfigureAwait(False)
                Using objtable As New DataTable
                    Using cmd As New SqlCommand("SELECT * FROM [BulletinCategories]", objDB)
                        objtable.Load(Await cmd.ExecuteReaderAsync().ConfigureAwait(False))
                    End Using

                    ' Bulletin categories use a different fill helper from story categories.
                    FillNewsCategoriesFromv4DataTableEx(objtable, objRoot, 0, False)
                End Using
            End Using

            _BulletinCategories = objRoot.Categories
        Catch ex As Exception
            ' As with story categories, a failed read leaves the cache empty rather than stale.
            _BulletinCategories = Nothing
            Return New ObjectResult(Of List(Of News.Database.Category))(ex)
        End Try

        Return New ObjectResult(Of List(Of News.Database.Category))(_BulletinCategories)
    End Function

#End Region


End Class

End Namespace
