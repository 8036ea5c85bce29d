Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Xml.Serialization
Imports System.ComponentModel.DataAnnotations
Imports GaldeLio.MyriadMediaEngineCore6.Categories
Imports System.Drawing
Imports GaldeLio.MyriadCore6
Imports GaldeLio.Common6.Methods

Namespace Database

    ''' <summary>
    ''' Database of news stories and related classes
    ''' </summary>
    Partial Public Class NewsDatabase
        Implements System.ComponentModel.INotifyPropertyChanged, INewsDatabase


#Region "Private members and properties"

#End Region


#Region "Public properties and methods"


        ''' <summary>
        ''' Read the news database settings from the database
        ''' </summary>
        ''' <returns>
        ''' An ObjectResult of type NewsDatabaseSettings.
        ''' </returns>
        Async Function ReadDatabaseSettingsAsync() As Task(Of ObjectResult(Of MyriadDatabaseCore6.News.Database.NewsDatabaseSettings)) Implements MyriadDatabaseCore6.News.Database.INewsDatabase.ReadDatabaseSettingsAsync
            Try
                Return Await NewsDbCoreShared.ReadDatabaseSettingsAsync(Me)
            Catch ex As Exception
                ' Unlike the write, a failed read is not traced in the debug log; the message and
                ' exception go back in the result with a Nothing value.
                Return New ObjectResult(Of MyriadDatabaseCore6.News.Database.NewsDatabaseSettings)(Nothing, ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Writes the specified settings to the database
        ''' </summary>
        ''' <param name="settings">
        ''' The settings to write.
        ''' </param>
        ''' <returns>
        ''' A BooleanResult object.
        ''' If an error occurs the result is False and holds the exception.
        ''' </returns>
        Async Function WriteDatabaseSettingsAsync(settings As MyriadDatabaseCore6.News.Database.NewsDatabaseSettings) As Task(Of GaldeLio.Common6.BooleanResult) Implements MyriadDatabaseCore6.News.Database.INewsDatabase.WriteDatabaseSettingsAsync
            DebugMode.EnterMethod()
            Try
                Return Await NewsDbCoreShared.WriteDatabaseSettingsAsync(settings, Me, True)
            Catch ex As Exception
                ___BRDebug.AppendException(ex)
                Return New GaldeLio.Common6.BooleanResult(False, ex)
            Finally
                ' Runs on success and on error, so each EnterMethod entry is always matched by an
                ' exit.
                DebugMode.ExitMethod()
            End Try
        End Function


        Async Function ReadStoryPrioritiesAsync() As Task(Of ObjectResult(Of List(Of Category))) Implements INewsDatabase.ReadStoryPrioritiesAsync
            DebugMode.EnterMethod()

            Dim list As New List(Of Category)
            Try
                Using cn = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(Me._DatabaseName, True)
                    Using dt As New DataTable
                        ' The ORDER BY keeps the returned list in ID order.
                        Using dc As New SqlCommand("SELECT * FROM [StoryPriorities] ORDER BY ID", cn)
                            ' Load reads the whole result into the table before the command is
                            ' disposed, so the rows stay usable after the inner Using ends.
                            dt.Load(Await dc.ExecuteReaderAsync)
                        End Using

                        For Each row As DataRow In dt.Rows
                            ' A missing ID, Name or BackColour column, or a value that will not
                            ' convert, throws here and fails the whole read rather than skipping
                            ' the row.
                            Dim cat As New Category With {
                                .Reference = row("ID"),
                                .Description = row("Name"),
                                .BackColour = row("BackColour")
                            }

                            list.Add(cat)
                        Next
                    End Using
                End Using

            Catch ex As Exception
                ' The error is reported to the user as well as returned in the result.
                ReportError(My.Resources.NewsResources.ReadingStoryPrioritiesFromTheDatabaseErrorText, ex.Message, True)
                Return New ObjectResult(Of List(Of Category))(ex)
            Finally
                DebugMode.ExitMethod()
            End Try

            ' Reached only when every row converted; a failure returns from the Catch instead, so
            ' callers never get a partial list.
            Return New ObjectResult(Of List(Of Category))(list)
        End Function


        ''' <summary>
        ''' Retrieves the current connection being used by the database
        ''' </summary>
        ''' <returns>
        ''' The connection properties as a DatabaseSettings object
        ''' </returns>
        Async Function GetDatabaseSettingsAsync() As Task(Of ObjectResult(Of NewsDatabaseSettings)) Implements INewsDatabase.GetDatabaseSettingsAsync
            ' Nothing is awaited here; this returns the settings already held in memory and never
            ' queries the database, unlike ReadDatabaseSettingsAsync.
            Await Task.CompletedTask

            Return New ObjectResult(Of NewsDatabaseSettings)(DatabaseSettings)

        End Function

        ''' <summary>
        ''' Checks to see if the specified news priority is in use
        ''' </summary>
        ''' <param name="priority">
        ''' The priority to check.
        ''' </param>
        ''' <returns>
        ''' A BooleanResult object.
        ''' The object has a True result for in use or False for available.
        ''' If an error occurs the object holds the exception.
        ''' </returns>
        Async Function IsNewsPriorityInUseAsync(priority As Integer) As Task(Of GaldeLio.Common6.BooleanResult) Implements MyriadDatabaseCore6.News.Database.INewsDatabase.IsNewsPriorityInUseAsync

            ' Errors are not reported or logged here; the caller receives the exception in the
            ' result.
            Try
                ' Create a connection:
                Using cn As SqlConnection = Await GetNewDbConnectionAsync()
                    ' And a command to see if anything is using the priority:
                    Using dc As New SqlClient.SqlCommand("SELECT TOP 1 ([Reference]) FROM [Stories] WHERE [Priority] = @Cat", cn)
                        ' The priority is passed as a parameter, so its value is never spliced
                        ' into the SQL text.
                        dc.Parameters.AddWithValue("@Cat", priority)
                        ' ExecuteScalar returns a single value - in this case the first field in the first row returned.
                        Dim d As Object = Await DatabaseMethods.ExecuteScalarRetryAsync(dc, 5, 250)

                        ' NULL if the priority is not in use; otherwise has the value of the unique Stories.Reference of a story that uses it
                        Return New GaldeLio.Common6.BooleanResult(d IsNot Nothing)
                    End Using
                End Using

            Catch ex As Exception
                ' Pass the exception to the calling method:
                Return New GaldeLio.Common6.BooleanResult(ex)
            End Try

        End Function

#End Region


#Region "Public Shared properties and methods"


#End Region


    End Class

End Namespace
