' Deletes category rows that are no longer wanted, sends events to the directory database, and
' moves stories or bulletins between categories. DeleteCategoriesAsync works on a connection the
' caller already holds. MoveItemToCategoryAsync opens its own connections. It writes edit history
' only after the category update has changed at least one row. A story moved to the archive
' category also has its linked media passed to ArchiveAudioAsync.
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database

Namespace Database
  Partial Public Class NewsDatabase

    ''' <summary>
    ''' Keeps only the category IDs in existingCatIDs and deletes every other row in the table for
    ''' catType. Any category type other than Story, Bulletin or Destination fails before SQL is
    ''' built. Any exception is returned as a failed BooleanResult instead of being thrown.
    ''' </summary>
    Private Async Function DeleteCategoriesAsync(conn As SqlClient.SqlConnection, catType As CategoryTypeEnum, existingCatIDs As List(Of Integer)) As Task(Of BooleanResult)
      ___BRDebug.EnterMethod2(DebugMode.Database)
      Select Case catType
        Case CategoryTypeEnum.Story, CategoryTypeEnum.Bulletin, CategoryTypeEnum.Destination
        Case Else
          Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.InvalidCategoryTypeText)

      End Select

      Try
        ' The IDs become a comma-separated literal, so [1, 4] gives "1,4". This is safe to embed
        ' in the SQL because each element is an Integer.
        Dim strCatIDList As String = Join(New List(Of String)(existingCatIDs.Select(Function(id) CStr(id))).ToArray, ",")

        ' Besides removing rows whose own ItemNumber is not kept, this also removes children whose
        ' parent is not kept. With list "1,4", a row with ItemNumber 4 and ParentItemNumber 2 is
        ' deleted. A row with ParentItemNumber 0 is judged only on its own number.
        Dim sqlQuery As New System.Text.StringBuilder($"DELETE FROM {EnumDescription(catType)} WHERE [ItemNumber] NOT IN ({strCatIDList}) OR ([ParentItemNumber] > 0 AND [ParentItemNumber] NOT IN ({strCatIDList}))")

        Using SqlCmd As New SqlClient.SqlCommand(sqlQuery.ToString, conn)
          Await DatabaseMethods.ExecuteNonQueryRetryAsync(SqlCmd)

        End Using

        Return New BooleanResult(True)

      Catch ex As Exception
        Return New BooleanResult(False, ex)

      Finally
        ___BRDebug.ExitMethod2(DebugMode.Database)

      End Try

    End Function

    ''' <summary>
    ''' Being an Async Sub, callers cannot await it, and exceptions from AddEventAsync are not
    ''' returned to them. It does nothing when no directory database is set.
    ''' </summary>
    Public Async Sub AddEventToDirectoryAsync(eventItem As Directory6.EventItem) Implements INewsDatabase.AddEventToDirectoryAsync
      If DirectoryDatabase IsNot Nothing Then
        With eventItem
          ' A zero ContactReference means none was given, so the current user's reference is used
          ' when a user is logged in.
          If .ContactReference = 0 And _CurrentUser IsNot Nothing Then .ContactReference = _CurrentUser.Reference
        End With

        Await DirectoryDatabase.AddEventAsync(eventItem)

      End If

    End Sub

    Public Async Function MoveItemToCategoryAsync(itemType As MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum, reference As Integer, newCategory As Integer, silentMode As Boolean) As Task Implements INewsDatabase.MoveItemToCategoryAsync

      Dim strQuery As String

      ' Only stories and bulletins have a table to update. Any other type returns without a change
      ' or history entry.
      Select Case itemType
        Case MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum.NewsStory
          strQuery = "UPDATE [Stories] "
        Case MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum.NewsBulletin
          strQuery = "UPDATE [Bulletins] "
        Case Else
          Exit Function

      End Select

      strQuery &= " SET [Category] = @NewCategory, [LastModifiedUtc] = @ModifiedUtc WHERE [Reference] = @Reference"

      Dim intRowsAffected As Integer

      ' Errors are swallowed here, so intRowsAffected stays 0 and the history and archive steps
      ' below are skipped.
      Try
        Using conn As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()

          Using SqlCmd As New SqlClient.SqlCommand(strQuery, conn)
            SqlCmd.Parameters.AddWithValue("@NewCategory", newCategory)
            SqlCmd.Parameters.AddWithValue("@ModifiedUtc", DateTime.UtcNow)
            SqlCmd.Parameters.AddWithValue("@Reference", reference)
            intRowsAffected = Await DatabaseMethods.ExecuteNonQueryRetryAsync(SqlCmd)

          End Using

        End Using

      Catch
      End Try

      If intRowsAffected > 0 Then
        Select Case itemType
          Case MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum.NewsStory
            Dim strCategory As Category = Nothing
            ' Each root story category is searched in turn, and the loop stops at the first root
            ' where FindCategory yields a match.
            For Each sCat As Category In DatabaseSettings.StoryCategories
              FindCategory(newCategory, sCat, strCategory)
              If strCategory IsNot Nothing Then Exit For
            Next

            ' With no match, the history text falls back to the numeric category ID instead of its
            ' description.
            If strCategory Is Nothing Then
              Await AddToEditHistoryAsync(itemType, reference, Date.UtcNow, String.Format(My.Resources.NewsResources.StoryValueMovedToCategoryValueText, ToInvariantString(reference), ToInvariantString(newCategory)))
            Else
              Await AddToEditHistoryAsync(itemType, reference, Date.UtcNow, String.Format(My.Resources.NewsResources.StoryValueMovedToCategoryValueText, ToInvariantString(reference), strCategory.Description))
            End If

            ' When a story moves into the archive category, its media IDs are collected so its
            ' audio can be archived. A failed query leaves the list empty, which skips archiving.
            If newCategory = MyriadDatabaseCore6.News.Enums.StoryCategoryEnum.Archive Then

              Dim existingMediaItems As New List(Of Integer)
              strQuery = "SELECT [MediaId] FROM [StoryMedia] WHERE [StoryReference] = @StoryRef"

              Try
                Using conn As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()
                  Using SqlCmd As New SqlClient.SqlCommand(strQuery, conn)
                    SqlCmd.Parameters.AddWithValue("@StoryRef", reference)

                    Using reader As SqlClient.SqlDataReader = Await DatabaseMethods.ExecuteReaderRetryAsync(SqlCmd)
                      While Await reader.ReadAsync
                        existingMediaItems.Add(reader.SafeItem(Of Integer)("MediaId", 0))
                      End While
                    End Using

                  End Using

                End Using

              Catch
              End Try

              If existingMediaItems.Any Then
                Await ArchiveAudioAsync(reference, existingMediaItems, silentMode)
              End If
            End If

          Case MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum.NewsBulletin
            Dim bltCat As Category = Nothing
            ' Unlike stories, only the first bulletin root category is searched.
            FindCategory(newCategory, DatabaseSettings.BulletinCategories.FirstOrDefault, bltCat)
            If bltCat Is Nothing Then
              Await AddToEditHistoryAsync(itemType, reference, Date.UtcNow, String.Format(My.Resources.NewsResources.BulletinValueMovedToCategoryValueText, ToInvariantString(reference), ToInvariantString(newCategory)))
            Else
              Await AddToEditHistoryAsync(itemType, reference, Date.UtcNow, String.Format(My.Resources.NewsResources.BulletinValueMovedToCategoryValueText, ToInvariantString(reference), bltCat.Description))
            End If

        End Select
      End If

    End Function

  End Class

End Namespace
