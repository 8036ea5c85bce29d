' Persists news housekeeping values and answers one lookup against the news database. The last
' captured audio id and its UTC date are saved as settings inside a transaction. The retrieval
' time and last value for a batch of feed rows are written in a single batched command. A separate
' query reports whether any story is assigned to a destination category. Each method logs its
' exceptions and does not rethrow them, so callers never see a failure.
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports System.ComponentModel
Imports GaldeLio.MyriadCore6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadNewsDatabaseCore6.Publish
Imports GaldeLio.MyriadCore6.Playout
Imports GaldeLio.MyriadNewsDatabaseCore6.News
Imports System.Transactions
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture
Imports GaldeLio.Common6.DatabaseMethods
Imports GaldeLio.MyriadDatabaseCore6.Directories

Namespace Database

    Partial Public Class NewsDatabase
        Implements INewsDatabase, INotifyPropertyChanged

#Region "Public Properties & Events"


#End Region

#Region "Private Variables"



#End Region

#Region "Stories Table"


#End Region

#Region "Stories Last Captured Table"

        ''' <summary>
        ''' Sets the last captured audio
        ''' </summary>
        ''' <returns></returns>
        Public Async Function SetLastCapturedAudioAsync(ByVal mediaId As Integer, ByVal dateUtc As Date) As Task Implements INewsDatabase.SetLastCapturedAudioAsync

            ' The two settings writes share one ReadCommitted scope, so they are meant to stand or
            ' fall together.
            Using Scope As TransactionScope = CreateTransactionScope(Transactions.IsolationLevel.ReadCommitted)
                Try

                    Using Connection As SqlConnection = Await FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName)

                        ' The UTC date is written only when the id write returns True.
                        ' Date.ToString formats the value with the current culture.
                        If WriteNumericSettingToDatabase(Connection, "Stories.LastCapturedAudio", mediaId) Then

                            ' Add the date
                            WriteStringSettingToDatabase(Connection, "Stories.LastCapturedAudioUtc", dateUtc.ToString)

                        End If

                    End Using

                    ' This line is reached only if no exception was thrown. Otherwise the scope is
                    ' disposed without Complete, which rolls the transaction back.
                    Scope.Complete()

                Catch ex As Exception
                    ' Log it
                    AppendException(ex)

                End Try

            End Using

        End Function

#End Region

#Region "Twitter RSS Feeds"

        ''' <summary>
        ''' Writes the twitter/RSS feed last updates table
        ''' </summary>
        ''' <param name="items"></param>
        ''' <returns></returns>
        Public Async Function WriteTwitterRssLastUpdatesAsync(items As List(Of TwitterRssInfo)) As Task Implements INewsDatabase.WriteTwitterRssLastUpdatesAsync

            Try

                Using Connection As SqlConnection = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName)

                    Using Command As New SqlCommand("", Connection)

                        ' Each item appends one UPDATE statement and its own parameters. An empty
                        ' list leaves CommandText empty.
                        For index As Integer = 0 To items.Count - 1

                            Dim info As TwitterRssInfo = items(index)

                            ' The index suffix keeps parameter names unique within the shared
                            ' command. For example, items 0 and 1 produce @Reference0 and
                            ' @Reference1, each bound to its own row.
                            Command.CommandText &=
                                   String.Format(
                                   "UPDATE [TwitterRssFeeds] SET [LastRetrievalUtc] = @LastRetrievalDate{0}, [LastValue] = @LastValue{1} WHERE [Reference] = @Reference{2};{3}",
                                   index,
                                   index,
                                   index,
                                   Environment.NewLine)

                            Command.Parameters.AddWithValue(String.Format("@Reference{0}", index), info.Reference)
                            Command.Parameters.AddWithValue(String.Format("@LastRetrievalDate{0}", index), info.LastRetrievalDateUtc)
                            Command.Parameters.AddWithValue(String.Format("@LastValue{0}", index), info.LastValue)

                        Next

                        ' All appended UPDATE statements are sent in a single execution rather
                        ' than one per item.
                        Await ExecuteNonQueryRetryAsync(Command)

                    End Using

                End Using

            Catch ex As Exception

                ' Only the exception message is logged here, not the full exception as in the
                ' other methods.
                AppendDebug($"Error updating Twitter/RSS feeds last checked: {ex.Message}")

            End Try

        End Function

#End Region

#Region "Destinations"

        ''' <inheritdoc/>
        ''' <summary>
        ''' Checks the destination for any items
        ''' </summary>
        ''' <param name="category"></param>
        ''' <returns></returns>
        Public Async Function DestinationContainsItemsAsync(category As Category) As Task(Of Boolean) Implements INewsDatabase.DestinationContainsItemsAsync

            ' A missing category or a reference of zero or below returns False without opening a
            ' connection.
            If category Is Nothing OrElse category.Reference <= 0 Then Return False

            Dim result As Boolean

            Try

                Using Connection As SqlConnection = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName)

                    Using Command As New SqlCommand("SELECT TOP 1 [DestinationReference] FROM [StoryDestinations] WHERE [DestinationReference] = @CategoryID", Connection)

                        Command.Parameters.AddWithValue("@CategoryID", category.Reference)

                        ' With TOP 1, any matching row yields a non-Nothing scalar and therefore
                        ' True. No matching row yields Nothing and therefore False.
                        result = Await ExecuteScalarRetryAsync(Command) IsNot Nothing

                    End Using

                End Using

            Catch ex As Exception

                AppendException(ex)

            End Try

            ' If an exception was caught, result keeps its default of False.
            Return result

        End Function

#End Region

    End Class

End Namespace
