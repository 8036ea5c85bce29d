' Reads category data for the news database: how many categories exist, whether any story uses a
' given category, and the category icon map. The two queries each open their own connection and
' run a scalar query through the retry helper with the same retry arguments. The count lets
' exceptions reach the caller. The in-use check instead packs a failure into its result. The icon
' lookup returns the stored icon field and queries nothing.
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports GaldeLio.Common6
Imports GaldeLio.Common6.GaldeLioScheduleAttribute
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Database

Namespace Database

    Partial Public Class NewsDatabase
        Implements INewsDatabase


#Region " Story Categories "

#Region " Story Categories Count "

        Public Async Function GetStoryCategoryCountAsync() As Task(Of Integer)

#If DEBUG Then
            DebugInMethod()
#End If

            ' Any exception is passed on to the caller, so a failure cannot be mistaken
            ' for an empty table.
            Try


                Using Connection = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(_DatabaseName, True)

                    Using Command As New SqlCommand("SELECT COUNT([Reference]) FROM [StoryCategories]", Connection)

                        ' COUNT always yields exactly one row, so the scalar is a number even when
                        ' the table is empty, and the cast gives zero.
                        Return CType(Await DatabaseMethods.ExecuteScalarRetryAsync(Command, 5, 250), Integer)

                    End Using

                End Using

            Catch ex As Exception
                Throw
            Finally
#If DEBUG Then
                DebugOutMethod()
#End If
            End Try

        End Function

#End Region

#Region " Check if Category is in Use "

        ''' <summary>
        ''' Check if news category is in use
        ''' </summary>
        ''' <param name="category">Category to check</param>
        ''' <returns>True if in use, false if not</returns>
        Public Async Function IsNewsCategoryInUseAsync(category As Integer) As Task(Of BooleanResult) Implements INewsDatabase.IsNewsCategoryInUseAsync


            Try

                Using Connection = Await GetNewDbConnectionAsync()

                    ' TOP 1 lets the query stop at the first matching story, and no match leaves
                    ' the scalar as Nothing.
                    Using Command As New SqlCommand("SELECT TOP 1 ([Reference]) FROM [Stories] WHERE [Category] = @Cat", Connection)
                        Command.Parameters.AddWithValue("@Cat", category)
                        Dim Result = Await DatabaseMethods.ExecuteScalarRetryAsync(Command, 5, 250)

                        ' For example, a category with no stories gets Nothing back, so this
                        ' returns False; any match returns True.
                        Return New BooleanResult(Result IsNot Nothing)

                    End Using

                End Using

            Catch ex As Exception
                ' A failed query comes back as a result holding the exception rather than False,
                ' so callers must check it before trusting the value.
                Return New BooleanResult(ex)
            End Try


        End Function

#End Region

#Region " Get Category Icons "

        ''' <summary>
        ''' Available Category Icons
        ''' </summary>
        Public Async Function GetCategoryIcons() As Task(Of ObjectResult(Of Dictionary(Of String, Byte()))) Implements INewsDatabase.GetCategoryIcons

            ' Awaiting a completed task keeps the signature async without any real asynchronous
            ' work.
            Await Task.CompletedTask

            'Return
            Return New ObjectResult(Of Dictionary(Of String, Byte()))(_CategoryIcons)

        End Function

#End Region


#End Region

    End Class

End Namespace
