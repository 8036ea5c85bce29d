Imports System.Data.SqlClient
Imports System.IO
Imports Prism.Events
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Directory.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.Category.Database
Imports GaldeLio.MyriadDatabaseCore6.LegacyMyriad4
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Database
Imports GaldeLio.MyriadDatabaseCore6.Locks.Database
Imports GaldeLio.MyriadDatabaseCore6.Production.Database
Imports GaldeLio.MyriadDatabaseCore6.Programme.Database
Imports GaldeLio.MyriadDatabaseCore6.Resources.Database
Imports GaldeLio.MyriadDatabaseCore6.Types.Database
Imports GaldeLio.MyriadDatabaseCore6.System.Database
Imports GaldeLio.MyriadDatabaseCore6.Locks
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json
Imports System.Net.Http
Imports HtmlAgilityPack
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad4
Imports GaldeLio.Multimedia6.ResponseModels
Imports GaldeLio.MyriadMediaEngineCore6.QueueRecord

Namespace LegacyMyriad4

    Partial Public Class MyriadNewsDatabase4

        ''' <summary>
        ''' Lists the ImageFilename of every StoryAttachments row for the story, ordered by
        ''' Position. Only the database is read; the files under the story folder are not checked,
        ''' so a listed name may have no file behind it.
        ''' </summary>
        Public Async Function ReadStoryImageAttachmentInfosAsync(storyReference As Integer) As Task(Of ObjectResult(Of List(Of String))) Implements INewsDatabase.ReadStoryImageAttachmentInfosAsync
            ' We can just make the output array filled with records as we find them
            Dim retVal As New List(Of String)

            Try
                Using db As SqlConnection = Await GetNewDbConnectionAsync()
                    Using cmd As New SqlCommand("SELECT * FROM [StoryAttachments] WHERE [StoryReference] = @StoryRef ORDER BY [Position]", db)
                        cmd.Parameters.AddWithValue("@StoryRef", storyReference)

                        Using sqlReader As SqlDataReader = Await cmd.ExecuteReaderRetryAsync(5, 250)
                            While Await sqlReader.ReadAsync
                                ' A row whose ImageFilename column is null adds Nothing to the
                                ' list, so callers should expect Nothing entries as well as names.
                                retVal.Add(SafeItem(Of String)(sqlReader, "ImageFilename", Nothing))
                            End While
                        End Using
                    End Using
                End Using

                Return New ObjectResult(Of List(Of String))(retVal)
            Catch ex As Exception
                ' On any failure the caller gets an empty list together with the exception, not
                ' Nothing. Names read before the failure are dropped.
                Return New ObjectResult(Of List(Of String))(New List(Of String), ex)
            End Try
        End Function

        ''' <summary>
        ''' Reads the file straight from disk and never touches the database. The path is the news
        ''' folder, then StoryFiles, then reference and filename joined by a dash. For example,
        ''' story 42 with "photo.jpg" gives StoryFiles\42-photo.jpg.
        ''' </summary>
        Public Async Function ReadStoryImageAttachmentAsync(storyReference As Integer, filename As String) As Task(Of ObjectResult(Of Byte())) Implements INewsDatabase.ReadStoryImageAttachmentAsync
            ' The method has no real asynchronous work. This await lets it stay Async, so an error
            ' from File.ReadAllBytes surfaces through the returned task.
            Await Task.CompletedTask

            Dim storyFile As String = Path.Combine(_FileLocations.News, "StoryFiles", $"{storyReference.ToInvariantString}-{filename}")
            If Not File.Exists(storyFile) Then
                ' A missing file gives an empty byte array and a FileNotFoundException instead of
                ' Nothing.
                Return New ObjectResult(Of Byte())(Array.Empty(Of Byte)(), New FileNotFoundException)
            Else
                Return New ObjectResult(Of Byte())(File.ReadAllBytes(storyFile))
            End If
        End Function

        Public Async Function DeleteStoryImageAttachmentAsync(storyReference As Integer, filename As String) As Task(Of BooleanResult) Implements INewsDatabase.DeleteStoryImageAttachmentAsync
            ' Bad arguments are rejected before any connection is opened, so nothing is deleted
            ' for a zero or negative reference or a blank name.
            If storyReference <= 0 Then
                Return New BooleanResult(False, New ArgumentException("storyReference"))
            End If

            If String.IsNullOrWhiteSpace(filename) Then
                Return New BooleanResult(False, New ArgumentException("filename"))
            End If

            Using db As SqlConnection = Await GetNewDbConnectionAsync()
                Using cmd As New SqlCommand("DELETE FROM [StoryAttachments] WHERE [StoryReference] = @StoryRef AND [ImageFilename] = @Filename", db)

                    cmd.Parameters.AddWithValue("@StoryRef", storyReference)
                    cmd.Parameters.AddWithValue("@Filename", filename)

                    ' The database row is removed first. The file is then deleted whether or not a
                    ' row matched.
                    Await cmd.ExecuteNonQueryRetryAsync(5, 250)
                End Using
            End Using

            ' This must build the same path as ReadStoryImageAttachmentAsync, or the file that is
            ' read and the file that is deleted would differ.
            Dim storyFile As String = Path.Combine(_FileLocations.News, "StoryFiles", $"{storyReference.ToInvariantString}-{filename}")
            ' Any error from deleting the file is swallowed. The result is True once the row
            ' delete has run.
            Try
                File.Delete(storyFile)
            Catch ex As Exception
            End Try

            Return New BooleanResult(True)
        End Function

        ''' <summary>
        ''' Returns the settings held in memory; the database is not read again.
        ''' </summary>
        Public Async Function GetDatabaseSettingsAsync() As Task(Of ObjectResult(Of NewsDatabaseSettings)) Implements INewsDatabase.GetDatabaseSettingsAsync
            Await Task.CompletedTask

            Return New ObjectResult(Of NewsDatabaseSettings)(DatabaseSettings)
        End Function

        ''' <summary>
        ''' The settings are saved through WriteDatabaseSettingsInternalAsync first. The cached
        ''' DatabaseSettings is replaced only after that succeeds, so a failed write leaves
        ''' GetDatabaseSettingsAsync returning the previous values.
        ''' </summary>
        Public Async Function WriteDatabaseSettingsAsync(settings As NewsDatabaseSettings) As Task(Of BooleanResult) Implements INewsDatabase.WriteDatabaseSettingsAsync
            Try
                ' Write the settings
                If (Not Await WriteDatabaseSettingsInternalAsync(settings)) Then
                    Return New BooleanResult
                End If

                DatabaseSettings = settings

            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try

            Return New BooleanResult(True)
        End Function

    End Class

End Namespace
