' Deletes a news source and reads the capture ranges of stored sources. Deletion runs inside a
' read-committed transaction scope: it optionally deletes the source's config file, then removes
' the source row and its Twitter RSS feed rows in one batch. Errors during deletion are reported
' and returned as a false result rather than thrown. Reading returns each source's name, range
' start and range end, sorted by start then end, and can leave out one source.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Transactions
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database

Namespace Database
Partial Public Class NewsDatabase

  Implements INewsDatabase, INotifyPropertyChanged

  Public Async Function DeleteNewsSourceAsync(reference As Integer, deleteConfigFile As Boolean, configFile As String,
                                              silentMode As Boolean) As Task(Of BooleanResult)
    Try
      Using ts = CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)

        If deleteConfigFile Then
          ' Errors from deleting the file are swallowed, so a missing or locked file does not stop
          ' the row deletion.
          Try
            DFSDelete(IO.Path.Combine(DirectCast(MyriadDatabase, MyriadDatabaseBase).FileLocations.News, "Sources", configFile))
          Catch ex As Exception
          End Try
        End If


        Using conn = Await GetNewDbConnectionAsync()
          Using cmd As New SqlCommand("", conn)
            ' Both statements share the single @Reference parameter; feed rows are matched through
            ' their SourceId column.
            cmd.CommandText += "DELETE FROM [Sources] WHERE [Reference] = @Reference;"
            cmd.CommandText += "DELETE FROM [TwitterRssFeeds] WHERE [SourceId] = @Reference;"

            cmd.Parameters.Add("@Reference", SqlDbType.Int).Value = reference

            Await cmd.ExecuteNonQueryRetryAsync(5, 10)
          End Using
        End Using

        ' If this is not reached, disposing the scope rolls back both deletes.
        ts.Complete()
      End Using

      Return BooleanResult.TrueResult
    Catch ex As Exception
      ReportError(String.Format(My.Resources.NewsResources.DeletingNewsSourceValueErrorText, reference), ex, silentMode)
      Return New BooleanResult(False, ex)
    End Try
  End Function

  Public Async Function ReadNewsSourceRangesAsync(excludeId As Integer) _
   As Task(Of List(Of Tuple(Of String, Integer, Integer))) _
   Implements INewsDatabase.ReadNewsSourceRangesAsync

    Dim res As New List(Of Tuple(Of String, Integer, Integer))

    Using conn = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, False)
      Using cmd As New SqlCommand("SELECT [SourceName],[CaptureRangeStart],[CaptureRangeEnd] FROM [Sources]", conn)
        ' An excludeId of zero or less applies no filter, so every source is returned.
        If excludeId > 0 Then
          ' The filter must be appended before the ORDER BY clause added below.
          cmd.CommandText += " WHERE [Reference] <> @Reference"
          cmd.Parameters.AddWithValue("@Reference", excludeId)
        End If

        cmd.CommandText += " ORDER BY [CaptureRangeStart],[CaptureRangeEnd]"

        Using rdr = Await cmd.ExecuteReaderRetryAsync(5, 250)
          Do While Await rdr.ReadAsync()
            res.Add(New Tuple(Of String, Integer, Integer)(
                    rdr.Item("SourceName"), rdr.Item("CaptureRangeStart"), rdr.Item("CaptureRangeEnd")))
          Loop
        End Using
      End Using
    End Using

    ' Returns an empty list when no rows match; unlike the delete method, errors reach the caller.
    Return res
  End Function

End Class
End Namespace
