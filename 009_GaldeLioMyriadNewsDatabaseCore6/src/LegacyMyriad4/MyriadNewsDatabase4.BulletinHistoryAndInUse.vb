' Reads a bulletin's edit history and checks whether a news category, news priority or bulletin
' category is still referenced by stored rows. Each method opens its own connection from
' GetNewDbConnectionAsync and runs one parameterised query through the DatabaseMethods retry
' helpers. Nested Using blocks dispose the connection, command and reader. The methods share no
' state, so they can be called in any order. Every exception is caught and returned inside the
' result object instead of being thrown, so callers must check each result for an error.
Option Explicit On
Option Infer On

Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Common
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.LegacyMyriad4.V2001C
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad.V2001C
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad4
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad.Common
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad4.Common.Database
Imports HtmlAgilityPack
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad4.V2001C.Database
Imports GaldeLio.MyriadDatabaseCore6.AppLog
Imports GaldeLio.MyriadDatabaseCore6.AppLog.Database
''' <summary>
''' An implementation of Myriad's News Database up to version 4.
''' </summary>
Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
    Implements INewsDatabase, INewsSr6, System.ComponentModel.INotifyPropertyChanged


#Region "News Bulletin Methods"

    ''' <summary>
    ''' Retrieve the bulletin edit history.
    ''' </summary>
    Public Async Function ReadBulletinEditHistoryAsync(reference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem))) Implements INewsBulletinSr.ReadBulletinEditHistoryAsync, INewsDatabase.ReadBulletinEditHistoryAsync

        ' Any exception from connecting, querying or converting a row lands in the Catch, so a
        ' partial list is never returned: the caller gets either every matching row or the error.
        Try

            Dim returnList As New List(Of EditHistoryItem)

            ' A fresh connection is opened per call and nothing is kept between calls; the Using
            ' closes it even when a read throws.
            Using connection As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()
                '
                'Create a command that will return a list of edit history items.
                Using command As New SqlClient.SqlCommand( _
                                      "SELECT [ActionDate],[LoginName],[ComputerName],[Notes] " _
                                    & "FROM [EditHistory] " _
                                    & "WHERE [ItemReference] = @BullRef " _
                                    & "AND [ItemType] = " & 43 & " " _
                                    & "ORDER BY [ActionDate]", connection)

                    ' Only the bulletin reference is a parameter, while the item type is fixed in
                    ' the SQL text, so rows of other item types with the same reference are left
                    ' out. ORDER BY [ActionDate] returns the entries oldest first.
                    command.Parameters.AddWithValue("@BullRef", reference)

                    ' The arguments 5 and 250 are passed to the retry helper here, the same values
                    ' every query in this file uses.
                    Using dataReader As SqlClient.SqlDataReader = Await DatabaseMethods.ExecuteReaderRetryAsync(command, 5, 250)

                        While Await dataReader.ReadAsync

                            ' Each column is read with Nothing as its fallback, so a missing
                            ' ActionDate becomes CDate(Nothing), the default Date value, instead
                            ' of raising an error.
                            Dim newEditHistoryItem As New EditHistoryItem With _
                               {.TimestampUtc = CDate(DatabaseMethods.SafeItem(dataReader, "ActionDate", Nothing)), _
                                  .LoginName = DatabaseMethods.SafeItem(dataReader, "LoginName", Nothing), _
                                  .LocationName = DatabaseMethods.SafeItem(dataReader, "ComputerName", Nothing), _
                                  .Notes = DatabaseMethods.SafeItem(dataReader, "Notes", Nothing)}

                            returnList.Add(newEditHistoryItem)

                        End While

                    End Using 'try read

                End Using 'close command

            End Using 'close connection

            ' A bulletin with no history rows gives an empty list, not an error.
            Return New ObjectResult(Of List(Of EditHistoryItem))(returnList)

        Catch ex As Exception
            Return New ObjectResult(Of List(Of EditHistoryItem))(ex)
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Is the specified news category in use?
    ''' </summary>
    Public Async Function IsNewsCategoryInUseAsync(category As Integer) As Task(Of BooleanResult) _
        Implements INewsDatabase.IsNewsCategoryInUseAsync

        Try

            Using connection As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()

                Using command As New SqlClient.SqlCommand("SELECT TOP 1 ([Reference]) " _
                                                        & "FROM [Stories] " _
                                                        & "WHERE [Category] = @Cat",
                                                        connection)

                    command.Parameters.AddWithValue("@Cat", category)

                    ' ExecuteScalar yields the first column of the first row, or Nothing when no
                    ' Stories row has this category.
                    Dim OutputNews As Object = Await DatabaseMethods.ExecuteScalarRetryAsync(command, 5, 250)

                    ' Any matching row counts as in use, even one whose Reference is DBNull,
                    ' because DBNull.Value is not Nothing.
                    Return New BooleanResult(OutputNews IsNot Nothing)

                End Using

            End Using


        Catch ex As Exception
            ' An error result is distinct from False, so a failed check must not be read as "not
            ' in use".
            Return New BooleanResult(ex)
        End Try

    End Function

    ''' <summary>
    ''' Is the specified news priority in use?
    ''' </summary>
    Public Async Function IsNewsPriorityInUseAsync(priority As Integer) As Task(Of BooleanResult) _
                            Implements INewsDatabase.IsNewsPriorityInUseAsync

        Try

            Using connection As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()

                Using command As New SqlClient.SqlCommand("SELECT TOP 1 ([Reference]) " _
                                                    & "FROM [Stories] " _
                                                    & "WHERE [Priority] = @Cat",
                                                    connection)

                    ' The query has the same shape as the category check but filters on the
                    ' Priority column of Stories.
                    command.Parameters.AddWithValue("@Cat", priority)

                    Dim outputNews As Object = Await DatabaseMethods.ExecuteScalarRetryAsync(command, 5, 250)

                    ' Nothing from the scalar means no story carries this priority, so the result
                    ' is False.
                    Return New BooleanResult(outputNews IsNot Nothing)

                End Using

            End Using


        Catch ex As Exception
            Return New BooleanResult(ex)
        End Try

    End Function

#Region "Bulletin Categories"

    ''' <summary>
    ''' Is the specified bulletin category is use.
    ''' </summary>
    Public Async Function IsBulletinCategoryInUseAsync(category As Integer) As Task(Of BooleanResult) _
                            Implements INewsDatabase.IsBulletinCategoryInUseAsync

        Try

            Using connection As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()

                ' Unlike the two story checks above, this query looks in the Bulletins table.
                Using command As New SqlClient.SqlCommand("SELECT TOP 1 ([Reference]) " _
                                                                        & "FROM [Bulletins] " _
                                                                        & "WHERE [Category] = @Cat", TryCast(connection, SqlClient.SqlConnection))

                    command.Parameters.AddWithValue("@Cat", category)

                    Dim OutputNews As Object = Await DatabaseMethods.ExecuteScalarRetryAsync(command, 5, 250)

                    ' A returned row of any value, DBNull included, marks the bulletin category as
                    ' in use.
                    Return (New BooleanResult(OutputNews IsNot Nothing))

                End Using

            End Using


        Catch ex As Exception
            ' As with the other checks, the failure travels back inside the result instead of
            ' being thrown.
            Return New BooleanResult(ex)
        End Try
    End Function

#End Region

End Class

End Namespace
