Imports GaldeLio.MyriadDatabaseCore6.News.Database

Namespace Database

    Partial Public Class NewsDatabase

        ''' <summary>
        ''' The number of stories created at or after createdSinceUtc. The legacy database answers
        ''' the same question through INewsDatabase; a v6 database keeps the time in [CreateDateUtc].
        ''' </summary>
        Public Async Function ReadTotalNumberStoriesAsync(createdSinceUtc As Date) As Task(Of IntegerResult) Implements INewsDatabase.ReadTotalNumberStoriesAsync
            Try
                Using conn = Await GetNewDbConnectionAsync()
                    Using cmd As New SqlClient.SqlCommand("SELECT count([Reference]) FROM [Stories] WHERE [CreateDateUtc]>=@createdSinceUtc", conn)
                        cmd.Parameters.AddWithValue("@createdSinceUtc", createdSinceUtc)
                        Dim n As Integer = Await cmd.ExecuteScalarAsync
                        Return New IntegerResult(n)
                    End Using
                End Using
            Catch ex As Exception
                Dim returnMsg As String = ReportError(My.Resources.NewsResources.ReadingTotalNumberOfStoriesFromDatabaseErrorText, ex, True)
                Return New IntegerResult(returnMsg, ex)
            End Try
        End Function

    End Class

End Namespace
