' Stores and reads image attachments for news stories. The image bytes are kept as files in a
' StoryFiles folder under the news file location, and the StoryAttachments table holds each
' story's ordered list of filenames. On disk, each file is named with the story reference, a
' hyphen and the stored filename, so the read method rebuilds the path from a reference plus a
' filename returned by the listing method. Adding writes the file first, then inserts the row and
' records an edit-history entry on the same connection. The three attachment methods catch
' exceptions and return them inside result objects, while media deletion is passed to a media
' helper along with the connection string.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Aliases
Imports GaldeLio.MyriadDatabaseCore6.CategoryFilters
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Ftp
Imports GaldeLio.MyriadDatabaseCore6.News.Http
Imports GaldeLio.MyriadDatabaseCore6.News.Objects
Imports GaldeLio.MyriadDatabaseCore6.News.Ops
Imports GaldeLio.MyriadDatabaseCore6.News.Rss
Imports GaldeLio.MyriadDatabaseCore6.News.Schedules
Imports GaldeLio.MyriadDatabaseCore6.News.Search
Imports GaldeLio.MyriadDatabaseCore6.News.Sql
Imports GaldeLio.MyriadDatabaseCore6.News.State

Namespace Database

    Partial Public Class NewsDatabase
        Implements System.ComponentModel.INotifyPropertyChanged, INewsDatabase

        ''' <summary>
        ''' Lists the filenames of the image attachments in a story.
        ''' </summary>
        ''' <param name="storyReference">The story reference.</param>
        ''' <returns>The filenames.</returns>
        Public Async Function ReadStoryImageAttachmentInfosAsync(storyReference As Integer) As Task(Of ObjectResult(Of List(Of String))) Implements INewsDatabase.ReadStoryImageAttachmentInfosAsync
            ' Filled in Position order, so the list matches the order in which attachments were
            ' added.
            Dim list As New List(Of String)

            Try
                Using connection As SqlConnection = Await GetNewDbConnectionAsync()
                    Using command As New SqlCommand("SELECT * FROM [StoryAttachments] WHERE [StoryReference] = @StoryRef ORDER BY [Position]", connection)
                        command.Parameters.AddWithValue("@StoryRef", storyReference)

                        Using reader As SqlDataReader = Await DatabaseMethods.ExecuteReaderRetryAsync(command, 5, 250)
                            While Await reader.ReadAsync()
                                ' CStr(Nothing) gives the helper a String-typed default, so each
                                ' row adds one String entry.
                                list.Add(DatabaseMethods.SafeItem(reader, "ImageFilename", CStr(Nothing)))
                            End While
                        End Using
                    End Using
                End Using

                Return New ObjectResult(Of List(Of String))(list)
            Catch ex As Exception
                ' On failure an empty list comes back with the exception, so this method never
                ' returns a null list.
                Return New ObjectResult(Of List(Of String))(New List(Of String), ex)
            End Try
        End Function

        ''' <summary>
        ''' Reads the bytes from an image attachment.
        ''' </summary>
        ''' <param name="storyReference">The story reference.</param>
        ''' <param name="filename">The filename.</param>
        ''' <returns>The bytes and optionally an error.</returns>
        Public Async Function ReadStoryImageAttachmentAsync(storyReference As Integer, filename As String) As Task(Of ObjectResult(Of Byte())) Implements INewsDatabase.ReadStoryImageAttachmentAsync
            ' Nothing here is awaited except this completed task, so the file read below runs
            ' synchronously on the caller's thread.
            Await Task.CompletedTask
            Try
                Dim folder As String = Path.GetFullPath(Path.Combine(FileLocations.News, "StoryFiles"))
                ' For example, reference 42 and "photo.jpg" resolve to "StoryFiles\42-photo.jpg".
                ' GetFullPath resolves any ".." segments before the containment check below.
                Dim filePath As String = Path.GetFullPath(Path.Combine(folder, String.Format("{0}-{1}", storyReference.ToInvariantString(), filename)))
                ' The trailing separator stops a sibling folder such as "StoryFiles2" from passing
                ' the prefix test.
                Dim folderPrefix As String = folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
                ' A filename that resolves outside the folder, such as one containing "..\", is
                ' rejected here, and the catch below turns that into an error result.
                If Not filePath.StartsWith(folderPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Throw New ArgumentException("The filename is not valid.", "filename")
                End If
                Return New ObjectResult(Of Byte())(File.ReadAllBytes(filePath))
            Catch ex As Exception
                ' The caller gets Nothing for the bytes, together with the exception message and
                ' the exception.
                Return New ObjectResult(Of Byte())(Nothing, ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Adds a story attachment image.
        ''' </summary>
        ''' <param name="storyReference">The story reference.</param>
        ''' <param name="filename">The filename.</param>
        ''' <param name="data">The binary data.</param>
        Public Async Function AddStoryImageAttachmentAsync(storyReference As Integer, filename As String, data As Byte()) As Task(Of StringResult) Implements INewsDatabase.AddStoryImageAttachmentAsync
            ' These checks return before anything touches the disk or the database.
            If storyReference <= 0 Then
                Return New StringResult(False, My.Resources.NewsResources.InvalidStoryReferenceErrorText)
            End If
            If String.IsNullOrWhiteSpace(filename) Then
                Return New StringResult(False, New ArgumentNullException("filename"))
            End If
            If data Is Nothing OrElse data.Length = 0 Then
                Return New StringResult("", New ArgumentException("data"))
            End If

            Dim folder As String = Path.Combine(_FileLocations.News, "StoryFiles")
            Try
                If Not Directory.Exists(folder) Then
                    Directory.CreateDirectory(folder)
                End If

                Dim sRef As String = storyReference.ToInvariantString()
                Dim nameBase As String = Path.GetFileNameWithoutExtension(filename)
                Dim position As String = ""
                Dim pos As Integer = 0
                Dim ext As String = Path.GetExtension(filename)
                Dim pathName As String = Path.Combine(folder, String.Format("{0}-{1}{2}", sRef, nameBase, ext))
                ' Probes for a free name: if "42-photo.jpg" exists it tries "42-photo[1].jpg",
                ' then "42-photo[2].jpg", and so on, so existing files are never overwritten.
                While File.Exists(pathName)
                    pos += 1
                    position = pos.ToInvariantString()
                    pathName = Path.Combine(folder, String.Format("{0}-{1}[{2}]{3}", sRef, nameBase, position, ext))
                End While
                File.WriteAllBytes(pathName, data)

                ' The stored filename leaves out the "42-" prefix so the read method can add it
                ' back, e.g. pos 2 stores "photo[2].jpg".
                If pos = 0 Then
                    filename = String.Format("{0}{1}", nameBase, ext)
                Else
                    filename = String.Format("{0}[{1}]{2}", nameBase, position, ext)
                End If

                Using connection As SqlConnection = Await GetNewDbConnectionAsync()
                    ' The subquery takes the next Position after the story's highest one, or 1
                    ' when the story has no attachments yet.
                    Dim sql As String = "INSERT INTO [StoryAttachments] ([StoryReference], [Position], [ImageFilename]) VALUES (@StoryRef, (SELECT ISNULL(MAX([Position])+1,1) FROM [StoryAttachments] WHERE [StoryReference] = @StoryRef), @ImageFilename)"
                    Using command As New SqlCommand(sql, connection)
                        command.Parameters.AddWithValue("@StoryRef", storyReference)
                        command.Parameters.AddWithValue("@ImageFilename", filename)
                        ' By this point the file is already on disk, so if the insert fails the
                        ' file remains while the exception is returned.
                        Await DatabaseMethods.ExecuteNonQueryRetryAsync(command, 5, 250)
                    End Using

                    ' Reuses the open connection, and logs the filename as stored, including any
                    ' [n] suffix.
                    Await AddToEditHistoryAsync(connection, NewsItemTypeEnum.StoryEventAttachments, storyReference, DateTime.UtcNow, String.Format(My.Resources.NewsResources.AddedAttachmentValueText, filename))
                End Using

                ' Returns the filename that was actually stored, which may differ from the one
                ' passed in.
                Return New StringResult(filename)
            Catch ex As Exception
                Return New StringResult(False, ex)
            End Try
        End Function

        ''' <summary>
        ''' Deletes a media attachment.
        ''' </summary>
        ''' <param name="mediaId">The media ID.</param>
        ''' <returns>A boolean result and optionally an error.</returns>
        Public Async Function DeleteNewsStoryMediaAttachmentAsync(mediaId As Integer) As Task(Of BooleanResult) Implements INewsDatabase.DeleteNewsStoryMediaAttachmentAsync
            ' Passes the connection string so the media helper can open its own connection.
            Return Await MyriadMedia.DeleteNewsStoryMediaAttachmentFromDatabaseAsync(_DatabaseConnectionString, mediaId)
        End Function

    End Class

End Namespace
