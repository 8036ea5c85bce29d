' Server hub methods let a connected client edit item titles in the media database: rename one,
' delete one, delete all unused, merge several into one, and title-case a set. Each method finds
' the caller's remote connection from the SignalR connection id and passes the request to that
' connection's media database layer. Any exception, including failure to find the connection, is
' reported and returned as a failed result instead of being thrown to the client. Title-casing
' reads each title with one reused parameterised command and renames only the titles whose text
' actually changes.
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPublicData.Core
Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core.News

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    Public Async Function RenameItemTitle(info As ItemTitleInfo) As Task(Of BooleanResult) Implements IConnectionSr.RenameItemTitle
        Try
            ' The lookup uses Context.ConnectionId, so each call works only on the caller's own
            ' session; if the lookup throws, the Catch below handles it.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Return Await remoteConnection.MyriadDatabase.Media.RenameItemTitleAsync(info)
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function

    Public Async Function DeleteItemTitle(itemTitleId As Integer) As Task(Of BooleanResult) Implements IConnectionSr.DeleteItemTitle
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Return Await remoteConnection.MyriadDatabase.Media.DeleteItemTitleAsync(itemTitleId)
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function

    Public Async Function DeleteAllUnusedItemTitles() As Task(Of IntegerResult) Implements IConnectionSr.DeleteAllUnusedItemTitles
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Return Await remoteConnection.MyriadDatabase.Media.DeleteAllUnusedItemTitlesAsync()
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' On failure the count is 0, and the exception travels back inside the result.
            Return New IntegerResult(0, ex)
        End Try
    End Function

    Public Async Function MergeItemTitles(itemTitleIds As List(Of ItemTitleInfo), destinationItemTitleInfo As ItemTitleInfo) As Task(Of IntegerResult) Implements IConnectionSr.MergeItemTitles
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Return Await remoteConnection.MyriadDatabase.Media.MergeItemTitlesAsync(itemTitleIds, destinationItemTitleInfo)
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New IntegerResult(0, ex)
        End Try
    End Function

    Public Async Function TitleCaseItemTitles(itemTitleIds As List(Of Integer)) As Task(Of IntegerResult) Implements IConnectionSr.TitleCaseItemTitles
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Dim delsql As SqlCommand

            Dim connection = Await remoteConnection.MyriadDatabase.GetNewDbConnectionAsync(False)

            Using (connection)
                delsql = New SqlCommand("SELECT ItemTitle from ItemTitles WHERE ItemTitleId=@ItemTitleId ", connection)
                Using (delsql)
                    ' The parameter is added once with a placeholder 0 and reassigned on each
                    ' pass, so one command serves the whole loop.
                    delsql.Parameters.AddWithValue("@ItemTitleId", 0)

                    ' Casing follows the culture of the current thread, so results can differ
                    ' between server cultures.
                    Dim ti As System.Globalization.TextInfo = System.Threading.Thread.CurrentThread.CurrentCulture.TextInfo

                    Dim count As Integer = 0
                    For Each itemTitleId In itemTitleIds
                        delsql.Parameters.Item("@ItemTitleId").Value = itemTitleId
                        ' An id with no matching row yields Nothing, which compares as an empty
                        ' string and is skipped by the next test.
                        Dim result = Await delsql.ExecuteScalarAsync()

                        If result > "" Then
                            ' Lowering first is needed because ToTitleCase leaves all-uppercase
                            ' words alone. For example, "THE BEATLES" would stay unchanged, but
                            ' after lowering to "the beatles" it becomes "The Beatles".
                            Dim newTitle = ti.ToTitleCase(ti.ToLower(result))
                            ' Titles already in title case are not renamed, so count holds only
                            ' real changes.
                            If newTitle <> result Then
                                Dim renameResult = Await remoteConnection.MyriadDatabase.Media.RenameItemTitleAsync(New ItemTitleInfo(itemTitleId, newTitle))
                                If renameResult.IsSuccess Then
                                    count += 1
                                Else
                                    ' A failed rename with a message ends the loop and returns
                                    ' that failure, and earlier renames stay in place. A failure
                                    ' without a message is passed over and the loop continues.
                                    If renameResult?.FailOrExceptionMessage > "" Then
                                        Return New IntegerResult(renameResult)
                                    End If
                                End If
                            End If
                        End If

                    Next

                    ' Returns how many titles were renamed, which is 0 for an empty id list.
                    Return New IntegerResult(count)
                End Using

            End Using

        Catch ex As Exception
            ' Database errors raised inside the loop also end here and are logged with the same
            ' message.
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New IntegerResult(0, ex)
        End Try
    End Function
End Class
