' Removes image attachments from stories, checks whether a story category is still in use, and
' saves bulletin categories through the shared category writer. Removing an attachment deletes its
' database row first and only then the file on disk. A failed file removal therefore still leaves
' the attachment gone from the database. Database calls go through the retry extensions on
' SqlCommand.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Database

Namespace Database
Partial Public Class NewsDatabase
    Implements INewsDatabase



#Region "Functions - Async"




    Public Async Function DeleteStoryImageAttachmentAsync(storyReference As Integer, filename As String) As Task(Of BooleanResult) Implements INewsDatabase.DeleteStoryImageAttachmentAsync
        ' Invalid arguments are reported in the result rather than thrown, and neither the
        ' database nor the disk is touched.
        If storyReference <= 0 Then
            Return New BooleanResult(False, New ArgumentException("storyReference"))
        ElseIf String.IsNullOrWhiteSpace(filename) Then
            Return New BooleanResult(False, New ArgumentException("filename"))
        End If


        Try


            Using cn As SqlConnection = Await GetNewDbConnectionAsync()

                Using cm As New SqlCommand("DELETE FROM [StoryAttachments] WHERE [StoryReference] = @StoryRef AND [ImageFilename] = @Filename", cn)

                    cm.Parameters.AddWithValue("@StoryRef", storyReference)
                    cm.Parameters.AddWithValue("@Filename", filename)

                    ' The affected row count is not checked, so the method still goes on to delete
                    ' the file and report success when no row matched.
                    Await cm.ExecuteNonQueryRetryAsync()

                End Using

            End Using


            'Delete file
            Dim fn As String = IO.Path.Combine(_FileLocations.News, "StoryFiles", $"{storyReference.ToInvariantString()}-{filename}")
            ' Errors while deleting the file are ignored, so the returned result reflects only the
            ' database delete.
            Try

                ' The trailing separator keeps a sibling folder such as StoryFiles2 from passing
                ' the prefix test. For example, reference 5 with filename a\..\..\x resolves
                ' outside StoryFiles, so the file is left alone.
                Dim storyFilesDir As String = IO.Path.GetFullPath(IO.Path.Combine(_FileLocations.News, "StoryFiles")).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                Dim fullFn As String = IO.Path.GetFullPath(fn)
                If fullFn.StartsWith(storyFilesDir, StringComparison.OrdinalIgnoreCase) Then
                    File.Delete(fullFn)
                End If

            Catch ex As Exception

            End Try


            Return New BooleanResult(True)


        Catch ex As Exception

            ex.AppendDebug()
            Return New BooleanResult(False)

        End Try
    End Function




    Public Async Function StoryCategoryContainsItemsAsync(category As Category) As Task(Of Boolean)
        If category Is Nothing OrElse category.Reference <= 0 Then Return False

        Using New DebugFunction(BRDebug, NameOf(StoryCategoryContainsItemsAsync))

            Try

                Dim containsItems As Boolean = False
                Using cn As SqlConnection = Await SharedSettings.FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(Me.DatabaseName, True)

                    Using cmtmp = New SqlCommand("SELECT TOP 1 [Reference] FROM [Stories] WHERE [Category] = @CategoryID", cn)

                        cmtmp.Parameters.AddWithValue("@CategoryID", category.Reference)

                        ' TOP 1 keeps the query cheap, and any returned row means the category
                        ' still holds stories.
                        containsItems = Await cmtmp.ExecuteScalarRetryAsync() IsNot Nothing

                    End Using

                End Using

                Return containsItems

            Catch ex As Exception

                ' After logging, the function ends without a Return, so Visual Basic yields the
                ' default False.
                ex.AppendDebug()

            End Try

        End Using

    End Function

    Public Async Function WriteBulletinCategoriesAsync(categories As List(Of Category)) As Task(Of BooleanResult) Implements INewsDatabase.WriteBulletinCategoriesAsync
        ' Bulletin categories use the generic category writer, selected by category type.
        Return Await WriteCategoriesAsync(CategoryTypeEnum.Bulletin, categories)
    End Function

#End Region

End Class
End Namespace
