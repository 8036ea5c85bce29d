' Looks up a news story in the database, either directly by integer reference or GUID, or by
' finding the story whose original audio file matches a filename for a given source. The
' audio-file lookup fetches only the matching reference through a scalar query and then hands it
' to the reference overload of ReadStoryAsync. Both ReadStoryAsync overloads validate their key
' and then call PrvReadStoryAsync, passing the unused key as 0 or Guid.Empty. Invalid input
' returns a result with Nothing and a resource message. A missing row or an exception returns a
' default ObjectResult.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Rundowns
Imports GaldeLio.MyriadDatabaseCore6.News.MediaLibrary

Namespace Database

    Partial Public Class NewsDatabase
        Implements GaldeLio.MyriadDatabaseCore6.News.Database.INewsDatabase


#Region "Read Methods"

        Public Async Function ReadStoryFromOriginalAudioFileAsync(sourceReference As Integer, filename As String) As Task(Of ObjectResult(Of Story)) Implements GaldeLio.MyriadDatabaseCore6.News.Database.INewsDatabase.ReadStoryFromOriginalAudioFileAsync

            DebugMode.EnterMethod("SourceReference: {0}, filename {1}", sourceReference, filename)

            ' These early returns sit outside the Try, so each one calls ExitMethod itself with
            ' its own message.
            If sourceReference <= 0 Then

                DebugMode.ExitMethod("Story ID not valid")

                Return New ObjectResult(Of Story)(Nothing, My.Resources.NewsResources.StoryIDNotValidText)

            End If

            If String.IsNullOrWhiteSpace(filename) Then

                DebugMode.ExitMethod("Filename not valid")

                Return New ObjectResult(Of Story)(Nothing, My.Resources.NewsResources.FilenameNotValidText)

            End If

            Try

                Using connection = Await GetNewDbConnectionAsync()

                    ' The stored value may be the full name or the name without its extension. For
                    ' example, "bulletin.mp3" matches a stored "bulletin.mp3" or "bulletin".
                    Dim query As String = "SELECT [Reference] FROM [Stories] WHERE [SourceReference] = @SourceRef AND ([OriginalAudioFile] = @Filetitle OR [OriginalAudioFile] = @Filename)"

                    Using command As New SqlClient.SqlCommand(query, connection)

                        command.Parameters.AddWithValue("@SourceRef", sourceReference)
                        command.Parameters.AddWithValue("@Filename", filename)
                        command.Parameters.AddWithValue("@Filetitle", System.IO.Path.GetFileNameWithoutExtension(filename))

                        Dim result = Await DatabaseMethods.ExecuteScalarRetryAsync(command, 5, 250)

                        ' If the scalar result is Nothing, CInt gives 0, so a missing row takes
                        ' the not-found branch below.
                        Dim reference As Integer = CInt(result)

                        If reference = 0 Then

                            DebugMode.Append("Story not found")

                            Return New ObjectResult(Of Story)

                        End If

                        DebugMode.Append("Existing Story found")

                        ' The found reference goes back through the public overload, so it is
                        ' validated and logged again.
                        Return Await ReadStoryAsync(reference)

                    End Using

                End Using

            Catch ex As Exception

                ' Any failure, including a conversion failure in CInt, is logged and swallowed
                ' rather than rethrown.
                ___BRDebug.AppendException(ex)

                Return New ObjectResult(Of Story)

            Finally

                ' Runs on every path that enters the Try, including the returns inside the Using
                ' blocks.
                DebugMode.ExitMethod()

            End Try

        End Function

        Public Async Function ReadStoryAsync(reference As Integer) As Task(Of ObjectResult(Of Story)) Implements GaldeLio.MyriadDatabaseCore6.News.Database.INewsDatabase.ReadStoryAsync

            DebugMode.EnterMethod("Reference: {0}", reference)

            If reference <= 0 Then

                DebugMode.ExitMethod("Story ID not valid")

                Return New ObjectResult(Of Story)(Nothing, My.Resources.NewsResources.StoryIDNotValidText)

            End If

            ' Guid.Empty is passed as the unused key beside the reference.
            Dim result = Await PrvReadStoryAsync(reference, System.Guid.Empty)

            DebugMode.ExitMethod()

            Return result

        End Function

        Public Async Function ReadStoryAsync(guid As Guid) As Task(Of ObjectResult(Of Story)) Implements GaldeLio.MyriadDatabaseCore6.News.Database.INewsDatabase.ReadStoryAsync

            DebugMode.EnterMethod("guid: {0}", guid)

            If guid = System.Guid.Empty Then

                DebugMode.ExitMethod("Story GUID not valid")

                Return New ObjectResult(Of Story)(Nothing, My.Resources.NewsResources.StoryGuidNotValidText)

            End If

            ' Zero is passed as the unused reference beside the GUID.
            Dim result = Await PrvReadStoryAsync(0, guid)

            DebugMode.ExitMethod()

            Return result

        End Function

#End Region

    End Class
End Namespace
