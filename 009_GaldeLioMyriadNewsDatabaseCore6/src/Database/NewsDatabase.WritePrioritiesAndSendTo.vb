Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DatypeMethods
Imports GaldeLio.Common6.FilenameMethods
Imports GaldeLio.Common6.VersionMethods
Imports GaldeLio.MyriadDatabaseCore6.Database
Imports GaldeLio.MyriadDatabaseCore6.Dialogs
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.SendTo
Imports GaldeLio.MyriadNewsDatabaseCore6.Database.NewsDatabaseTableDefinitions

Namespace Database
Partial Public Class NewsDatabase

#Region "Story Priorities"

    ''' <summary>
    ''' Writes the edited story priorities, then deletes stored priorities that are not in the list.
    ''' Every entry's reference, edited or not, goes into the keep list, so unedited priorities
    ''' survive the delete. The commands run without a transaction scope, so writes made before a
    ''' failure stay in place. Errors are logged and come back inside the result instead of being
    ''' thrown.
    ''' </summary>
    Public Async Function WriteStoryPrioritiesAsync(priorities As List(Of Category)) As Task(Of BooleanResult)

        ' Get a list of the priorities to keep
        Dim editedPriorities As List(Of String) = New List(Of String)

        Try

            ' There may be several categories with the same description and colour
            ' Therefore we cannot delete non-edited priorities that use description and colour as a reference

            If priorities.Where(Function(p) p.IsEdited).Count = 0 Then
                ' When nothing is edited, Exit Try skips the writes, the delete and the flag
                ' reset, and the method still returns success. So an empty list deletes nothing,
                ' unlike the SendTo writer below.
                ___BRDebug.Append("No edited Priorities")
                Exit Try
            End If

            ' The connection is always requested in silent mode, since this method takes no
            ' silentMode argument.
            Using connection = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, True)

                For Each priority In priorities

                    If priority.IsEdited Then

                        ' A reference of 0 marks a priority that has not been stored yet.
                        If priority.Reference = 0 Then            ' New Category - insert
                            Using sqlCommand = New SqlCommand("INSERT INTO [StoryPriorities] (Name,BackColour) VALUES (@Name,@BackColour);SELECT SCOPE_IDENTITY()", connection)
                                sqlCommand.Parameters.AddWithValue("@Name", priority.Description)
                                sqlCommand.Parameters.AddWithValue("@BackColour", priority.BackColour)
                                ' SCOPE_IDENTITY returns a decimal, which CInt converts. The new
                                ' ID is written back so that it joins the keep list below.
                                priority.Reference = CInt(Await ExecuteScalarRetryAsync(sqlCommand, 5, 250))

                            End Using

                        Else                                      ' Write to existing Category
                            Using sqlCommand = New SqlCommand(
                                "UPDATE [StoryPriorities] SET Name = @Name, BackColour = @BackColour WHERE [ID] = @ID", connection)
                                sqlCommand.Parameters.AddWithValue("@ID", priority.Reference)
                                sqlCommand.Parameters.AddWithValue("@Name", priority.Description)
                                sqlCommand.Parameters.AddWithValue("@BackColour", priority.BackColour)
                                Await ExecuteNonQueryRetryAsync(sqlCommand, 5, 250)

                            End Using

                        End If

                    End If

                    ' This runs after the insert, so a new row's ID is kept. For example, existing
                    ' IDs 3 and 7 plus a new row given 12 produce "NOT IN (3,7,12)".
                    editedPriorities.Add(CStr(priority.Reference))

                Next

                ' Delete Categories that have been deleted
                Using sqlCommand = New SqlCommand(
                    $"DELETE FROM [StoryPriorities] WHERE [ID] NOT IN ({Join(editedPriorities.ToArray, ",")})", connection)
                    Await ExecuteNonQueryRetryAsync(sqlCommand, 5, 250)
                End Using

            End Using

            ' The flags are cleared only after every write and the delete succeed. On an exception
            ' they stay set, so a later call writes the same entries again.
            For Each priority In priorities
                priority.IsEdited = False
            Next

        Catch ex As Exception

            ___BRDebug.AppendException(ex)

            Return New BooleanResult(ex)

        Finally

            ___BRDebug.ExitMethod()

        End Try

        ' Reached after a normal finish or after the early Exit Try.
        Return New BooleanResult(True)

    End Function

#End Region

#Region "Story SendTo Locations"

    ''' <summary>
    ''' Writes every SendTo location, not only edited ones, then deletes the rows whose reference is
    ''' not in the list. Returns True only when every command succeeds. Any exception is logged and
    ''' False is returned.
    ''' </summary>
    Public Async Function WriteSendToLocationsAsync(items As List(Of SendToLocation), silentMode As Boolean) As Task(Of Boolean)

        ' Starts as False and becomes True only if the Try reaches its end.
        Dim successful As Boolean

        Try

            Dim editedItems As List(Of String) = New List(Of String)

            Using connection = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

                For Each item In items

                    ' An ID of 0 marks a new location, which is inserted. SCOPE_IDENTITY then
                    ' returns its key.
                    If item.ID = 0 Then
                        Using sqlCommand = New SqlCommand(
                            "INSERT INTO [SendTo] 
                                                            (Description,ItemType,FileType,FormatString,FilePath,FilenamePrefix,FilenameFormat,FilenameSuffix) 
                                                            VALUES 
                                                            (@Description,@ItemType,@FileType,@FormatString,@FilePath,@FilenamePrefix,@FilenameFormat,@FilenameSuffix);
                                                            SELECT SCOPE_IDENTITY()", connection)

                            sqlCommand.Parameters.AddWithValue("@Description", item.Description)
                            sqlCommand.Parameters.AddWithValue("@ItemType", item.ItemType)
                            sqlCommand.Parameters.AddWithValue("@FileType", item.FileType)
                            sqlCommand.Parameters.AddWithValue("@FormatString", item.AudioFormatSerialisation)
                            sqlCommand.Parameters.AddWithValue("@FilePath", item.FilePath)
                            sqlCommand.Parameters.AddWithValue("@FilenamePrefix", item.FilenamePrefix)
                            sqlCommand.Parameters.AddWithValue("@FilenameFormat", item.FilenameFormat)
                            sqlCommand.Parameters.AddWithValue("@FilenameSuffix", item.FilenameSuffix)
                            ' The new key is stored back on the item, so it joins the keep list
                            ' and a later call updates the row instead of inserting it again.
                            item.ID = CInt(Await ExecuteScalarRetryAsync(sqlCommand, 5, 250))

                        End Using
                    Else
                        Using sqlCommand = New SqlCommand(
                                           "UPDATE [SendTo] SET 
                                                            Description = @Description,
                                                            ItemType = @ItemType,
                                                            FileType = @FileType,
                                                            FormatString = @FormatString,
                                                            FilePath = @FilePath,
                                                            FilenamePrefix = @FilenamePrefix,
                                                            FilenameFormat = @FilenameFormat,
                                                            FilenameSuffix = @FilenameSuffix WHERE [Reference] = @Reference",
                                           connection)

                            ' The item's ID is matched against the table's Reference column.
                            sqlCommand.Parameters.AddWithValue("@Reference", item.ID)
                            sqlCommand.Parameters.AddWithValue("@Description", item.Description)
                            sqlCommand.Parameters.AddWithValue("@ItemType", item.ItemType)
                            sqlCommand.Parameters.AddWithValue("@FileType", item.FileType)
                            sqlCommand.Parameters.AddWithValue("@FormatString", item.AudioFormatSerialisation)
                            sqlCommand.Parameters.AddWithValue("@FilePath", item.FilePath)
                            sqlCommand.Parameters.AddWithValue("@FilenamePrefix", item.FilenamePrefix)
                            sqlCommand.Parameters.AddWithValue("@FilenameFormat", item.FilenameFormat)
                            sqlCommand.Parameters.AddWithValue("@FilenameSuffix", item.FilenameSuffix)
                            Await ExecuteNonQueryRetryAsync(sqlCommand, 5, 250)

                        End Using

                    End If

                    ' Every item's ID is collected, new or existing, so the delete below removes
                    ' only rows missing from the list.
                    editedItems.Add(CStr(item.ID))

                Next

                ' An empty list would produce "NOT IN ()", which is not valid SQL, so this case is
                ' handled by its own branch. For example, items with IDs 2 and 5 keep only rows 2
                ' and 5.
                If editedItems.Any Then
                    Using sqlCommand = New SqlCommand(
                        $"DELETE FROM [SendTo] WHERE [Reference] NOT IN ({Join(editedItems.ToArray(), ",")})", connection)

                        Await ExecuteNonQueryRetryAsync(sqlCommand, 5, 250)
                    End Using
                Else
                    ' An empty list clears the whole table. The priorities writer instead returns
                    ' early and deletes nothing.
                    Using sqlCommand = New SqlCommand(
                        "DELETE FROM [SendTo]", connection)

                        Await ExecuteNonQueryRetryAsync(sqlCommand, 5, 250)
                    End Using
                End If

            End Using

            ' Set only after the connection has been disposed without an error.
            successful = True

        Catch ex As Exception

            ' The exception is logged and not rethrown, so the caller sees only the False result.
            ___BRDebug.AppendException(ex)

        Finally

            ___BRDebug.ExitMethod()

        End Try

        Return successful

    End Function

#End Region

End Class
End Namespace
