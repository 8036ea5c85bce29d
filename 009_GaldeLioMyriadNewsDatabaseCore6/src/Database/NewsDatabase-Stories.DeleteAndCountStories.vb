' Deletes one news story with everything linked to it, and counts all stories. DeleteStoryAsync
' can first remove the story's audio media, and only media in the capture range. It then runs one
' batched delete and writes an edit history entry inside a ReadCommitted transaction scope. After
' the commit it removes the story's files from disk. Both methods wrap their work in
' EnterMethod2/ExitMethod2 tracing and report errors through result objects rather than by
' throwing.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.AudioChannelsEnum
Imports GaldeLio.Common6.DatabaseMethods
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports System.IO
Imports GaldeLio.Common6.MimeTypeMethods
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Common6.CommonMethods
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports System.ComponentModel
Imports System.Threading

Namespace Database
Partial Public Class NewsDatabase
    Implements INotifyPropertyChanged, INewsDatabase

#Region "Methods"

    Public Async Function DeleteStoryAsync(Reference As Integer) As Task(Of BooleanResult) Implements INewsDatabase.DeleteStoryAsync
        EnterMethod2(DebugMode.Database, $"Reference: {Reference}")
        ' ExitMethod2 is called by hand here because the Try/Finally that would otherwise call it
        ' has not been entered yet.
        If Reference <= 0 Then ExitMethod2(DebugMode.Database, "Invalid Story reference") : Return New BooleanResult(False, NewsResources.InvalidStoryReferenceErrorText)

        Try

#Region "Delete attached audio"

            ' This media deletion runs before the transaction scope is created, so the scope does
            ' not cover it and cannot roll it back.
            If DatabaseSettings.DeleteStoryAudio Then

                'read the media references for the story into a temp list
                Dim ReadList As New List(Of Integer)
                Using tmpCon As SqlClient.SqlConnection = Await GetNewDbConnectionAsync()
                    Using c As New SqlClient.SqlCommand("SELECT DISTINCT [MediaId] FROM [StoryMedia] WHERE [StoryReference] = @StoryID", tmpCon)
                        c.Parameters.AddWithValue("@StoryID", Reference)
                        Using r As SqlClient.SqlDataReader = Await ExecuteReaderRetryAsync(c, 5, 250)
                            While Await r.ReadAsync
                                ' DISTINCT makes each media item appear once, so the loop never
                                ' deletes the same item twice.
                                ReadList.Add(Val(r("MediaId")))
                            End While
                        End Using

                    End Using

                    'delete the attached media
                    If ReadList.Any Then

                        For Each CurrentMediaRef In ReadList

                            'only delete audio that is in the capture range
                            If IsSuccess(AudioIsInCaptureRange(CurrentMediaRef)) = False Then Continue For

                            ' If this call throws, control jumps to the outer Catch, so the story
                            ' rows are left in place.
                            Await MyriadDatabase.Media.DeleteItemAsync(CurrentMediaRef, Nothing, True)

                        Next
                    End If
                End Using

            End If

#End Region

            'perform the database operations
            Using ts = CreateTransactionScope(System.Transactions.IsolationLevel.ReadCommitted)

                'all database processing is done here
                Using conn = Await GetNewDbConnectionAsync

                    'add lines for the original story and the attachments
                    Dim lSQLCommand As New List(Of String)
                    ' All five statements are joined with spaces into one batch that shares
                    ' @StoryID. For example, reference 42 removes the story row, its attachments,
                    ' media links and destinations, and any bulletin entries of item type Story
                    ' that point at 42.
                    lSQLCommand.Add("DELETE FROM [Stories] WHERE [Reference] = @StoryID")
                    lSQLCommand.Add("DELETE FROM [StoryAttachments] WHERE [StoryReference] = @StoryID")
                    lSQLCommand.Add("DELETE FROM [StoryMedia] WHERE [StoryReference] = @StoryID")
                    lSQLCommand.Add("DELETE FROM [StoryDestinations] WHERE [StoryReference] = @StoryID")

                    'add line to remove the story from any bulletins
                    lSQLCommand.Add($"DELETE FROM [BulletinItems] WHERE [ItemType] = {Val(NewsItemTypeEnum.Story)} AND [ItemReference] = @StoryID")

                    'create the delete command
                    Using cmd As New SqlClient.SqlCommand(Join(lSQLCommand.ToArray, " ") & ";", conn)

                        'add parameters common to all commands
                        cmd.Parameters.AddWithValue("@StoryID", ToInvariantString(Reference))

                        Await ExecuteNonQueryRetryAsync(cmd, 5, 250)

                    End Using

                    'update the edit history
                    Dim HistoryResult = Await AddToEditHistoryAsync(conn, NewsItemTypeEnum.Story, Reference, Date.UtcNow, NewsResources.StoryDeletedText)
                    ' Returning here skips ts.Complete. The scope is then disposed without
                    ' completing, so the batched deletes are rolled back. The Finally block still
                    ' runs.
                    If IsSuccess(HistoryResult) = False Then Return New BooleanResult(False, String.Format(NewsResources.DeletingStoryErrorText, Reference))

                End Using
                ' Complete is reached only after both the batch and the history entry succeed. The
                ' commit itself takes effect when the scope is disposed.
                ts.Complete()

                'delete all associated files - for all formats
                Dim FilePath As String = Path.Combine(Me.FileLocations.News, "StoryFiles")
                ' Matches every file named with the reference and a hyphen. For example, 42 gives
                ' "42-*", which matches "42-anything" in any format but not "420-x".
                Dim SearchString As String = ToInvariantString(Reference) & "-*"
                ' A missing folder gives an empty sequence, so neither loop does anything.
                Dim files = If(Directory.Exists(FilePath), Directory.EnumerateFiles(FilePath, SearchString), Enumerable.Empty(Of String)())

                If DbCoreShared.UseDFSCompatibility Then

                    'use the DFS compatible delete method
                    For Each f In files
                        ' Errors on single files are ignored so that one locked file cannot turn
                        ' an already committed delete into a failure.
                        Try
                            GeneralEx.DFSDelete(f)
                        Catch ex As Exception

                        End Try
                    Next
                Else

                    'use the thread optimised file deletion method
                    For Each f In files.AsParallel
                        Try
                            File.Delete(f)
                        Catch ex As Exception

                        End Try
                    Next
                End If

                ' Success is returned even when some files could not be removed, because file
                ' errors are swallowed.
                Return New BooleanResult(True)
            End Using
        Catch ex As Exception
            ' Any exception from the media, query or history steps becomes a failed result that
            ' carries the exception and the reported message.
            Return New BooleanResult(False, ex) With {.FailMessage = ReportError(String.Format(NewsResources.DeletingStoryErrorText, Reference), ex, True, False)}
        Finally
            ExitMethod2(DebugMode.Database, "")
        End Try
    End Function

    Public Async Function ReadTotalNumberStoriesAsync() As Task(Of IntegerResult) Implements INewsDatabase.ReadTotalNumberStoriesAsync
        EnterMethod2(DebugMode.Database, "")
        Try

            'all database processing is done here
            Using conn = Await GetNewDbConnectionAsync
                ' COUNT of a column counts only rows where Reference is not null.
                Using cmd As New SqlClient.SqlCommand("SELECT count([Reference]) FROM [Stories]", conn)

                    'read the number of stories
                    Dim n As Integer = Await cmd.ExecuteScalarAsync
                    ' The Object returned by ExecuteScalarAsync is converted implicitly to
                    ' Integer.
                    Return New IntegerResult(n)

                End Using
            End Using

        Catch ex As Exception
            Dim ReturnMsg As String = ReportError(NewsResources.ReadingTotalNumberOfStoriesFromDatabaseErrorText, ex, True)
            ' The error is returned inside the IntegerResult instead of being thrown to the
            ' caller.
            Return New IntegerResult(ReturnMsg, ex)
        Finally
            ExitMethod2(DebugMode.Database, "")
        End Try
    End Function
#End Region

End Class
End Namespace
