Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Timers
Imports System.ComponentModel
Imports GaldeLio.Common6.Network
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture
Imports GaldeLio.MyriadNewsDatabaseCore6.Localisation
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Database
Imports System.Xml.Serialization
Imports GaldeLio.MyriadNewsDatabaseCore6.Database

Namespace Database
Partial Public Class NewsDatabase
  Implements INotifyPropertyChanged, INewsDatabase



  Public Async Function WriteTwitterRssFeedsAsync(type As TwitterRssInfo.FeedTypeEnum, sourceId As Integer, feeds As List(Of TwitterRssInfo), silentMode As Boolean) As Task Implements INewsDatabase.WriteTwitterRssFeedsAsync
    ___BRDebug.EnterMethod2(DebugMode.Database, "")
    Try
      Try
        If sourceId <= 0 Then ___BRDebug.Append("Cannot save: SourceId Is 0", DebugMode.Database, DebugIndent.None) : Return
        ' Returning here also skips the delete, so a missing list leaves the source's stored feeds
        ' untouched. An empty list removes every stored feed of this type for the source.
        If feeds Is Nothing Then ___BRDebug.Append("Cannot save: feeds is Nothing", DebugMode.Database, DebugIndent.None) : Return

        Using sqlConnection = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(_DatabaseName, silentMode)

          'First update/insert the feeds

          Dim sql As String = ""
          For Each feed In feeds

            'Update/insert the record
            If feed.IsEdited Then
              sql = "IF EXISTS(SELECT [Reference] FROM [TwitterRssFeeds] WHERE [Reference] = @Reference)
UPDATE [TwitterRssFeeds] SET Source = @Source, CaptureImages = @CaptureImages, Category = @Category, Priority = @Priority WHERE [Reference] = @Reference
ELSE
INSERT INTO [TwitterRssFeeds] (SourceId, FeedType, Source, CaptureImages, Category, Priority) VALUES (@SourceId, @FeedType, @Source, @CaptureImages, @Category, @Priority); SELECT SCOPE_IDENTITY()"
              Using sqlCommand = New SqlCommand(sql, sqlConnection)
                sqlCommand.Parameters.AddWithValue("@Source", feed.SourceUri)
                sqlCommand.Parameters.AddWithValue("@CaptureImages", feed.CaptureImages)
                sqlCommand.Parameters.AddWithValue("@Category", feed.Category)
                sqlCommand.Parameters.AddWithValue("@Priority", feed.Priority)
                sqlCommand.Parameters.AddWithValue("@Reference", feed.Reference)
                sqlCommand.Parameters.AddWithValue("@SourceId", sourceId)
                sqlCommand.Parameters.AddWithValue("@FeedType", type)
                ' A Reference of 0 marks a new feed: the IF EXISTS finds no row, the INSERT runs,
                ' and SCOPE_IDENTITY returns the new key.
                If feed.Reference = 0 Then
                  'Get the new Reference
                  feed.Reference = Await GaldeLio.Common6.DatabaseMethods.ExecuteScalarRetryAsync(sqlCommand, 5, 250)
                Else
                  ' SourceId and FeedType are written only on insert, never changed by the update.
                  Await GaldeLio.Common6.DatabaseMethods.ExecuteNonQueryRetryAsync(sqlCommand, 5, 250)
                End If
              End Using
            End If
          Next

          'We have added/update the feeds, now delete everything that we no longer need

          sql = "DELETE FROM [TwitterRssFeeds] WHERE SourceId = @SourceId AND FeedType = @FeedType AND [Reference] NOT IN ("
          ' The list holds every feed's Reference, not only the edited ones, so unedited feeds
          ' survive the delete. It must run after the loop so that new references are included,
          ' e.g. references 3, 7 and 12 give "NOT IN (3,7,12)". An empty list gives "NOT IN (0)".
          sql &= If(feeds.Any, Join(feeds.Select(Function(f) CStr(f.Reference)).ToArray, ","), "0")
          sql &= ")"
          Using sqlCommand = New SqlCommand(sql, sqlConnection)
            sqlCommand.Parameters.AddWithValue("@SourceId", sourceId)
            sqlCommand.Parameters.AddWithValue("@FeedType", type)
            Await GaldeLio.Common6.DatabaseMethods.ExecuteNonQueryRetryAsync(sqlCommand, 5, 250)
          End Using

        End Using 'sqlConnection

      Catch ex As Exception
        ___BRDebug.AppendException2(ex)
        ' The exception is logged, then rethrown to the caller. The Finally still logs the exit.
        Throw
      End Try
    Finally
      ___BRDebug.ExitMethod2(DebugMode.Database, "")
    End Try
  End Function

  ''' <summary>
  ''' Update the database last accessed time to coincide with the laptop/PC time
  ''' </summary>
  Private Async Sub _HouseKeepingTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _HouseKeepingTimer.Elapsed
    If Not String.IsNullOrWhiteSpace(_DatabaseConnectionString) Then

      'Don't overfill the database with many samples
      If (DateTime.UtcNow - _LastDatabaseAccessedTimerUtc).TotalSeconds > 120 Then
        ' This is an Async Sub and cannot be awaited, so housekeeping starts without waiting for
        ' it.
        UpdateDatabaseLastAccessedAsync(True)
        Await DoHouseKeepingAsync(True)
      End If

    End If
  End Sub

  Async Function ReadDestinationsAsync() As Task(Of ObjectResult(Of List(Of Category))) Implements INewsDatabase.ReadDestinationsAsync
    Return Await ReadCategoriesAsync(CategoryTypeEnum.Destination)
  End Function

  Private Async Sub UpdateDatabaseLastAccessedAsync(silentMode As Boolean)
    'Get the application name and version
    Dim version = String.Format("{0} v{1}", ___BRGeneral.GetApplicationProductName, ___BRGeneral.GetApplicationVersionString)

    If Await GaldeLio.Common6.DatabaseMethods.SetDatabaseLastAccessedAsync(_DatabaseConnectionString, 0, DateTime.UtcNow, version, silentMode) Then
      ' The time is stamped only when the write succeeds, so a failed write is tried again on the
      ' next tick.
      _LastDatabaseAccessedTimerUtc = DateTime.UtcNow
    End If
  End Sub

End Class
End Namespace
