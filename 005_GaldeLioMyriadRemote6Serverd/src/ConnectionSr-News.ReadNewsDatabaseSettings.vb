' Returns the news database settings of the remote connection that sent the request. It answers
' with a message-only result when the server settings turn news database use off or when that
' connection has no news database open. Any exception during lookup or reading comes back wrapped
' in the result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadRemote6.Core
Partial Public Class ConnectionSr
Implements IMyriadDatabaseNewsSr
    Public Async Function ReadNewsDatabaseSettings() As Task(Of ObjectResult(Of NewsDatabaseSettings)) Implements IMyriadDatabaseNewsSr.ReadNewsDatabaseSettings

        ' Gives the Async function an Await, since every other return path is reached without
        ' awaiting.
        Await Task.CompletedTask

        Debug.EnterMethod()
        ' Checked before the connection lookup, so a disabled server answers without touching
        ' connection state.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            Debug.ExitMethod("News database access disabled")
            Return New ObjectResult(Of NewsDatabaseSettings)(Nothing, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of NewsDatabaseSettings)(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)

            Return Await remoteConnection.MyriadNewsDatabase.ReadDatabaseSettingsAsync
        Catch ex As Exception
            ___BRDebug.ReportError(, RESStringResources.CouldntFindConnectionErrorText, ex)

            Return New ObjectResult(Of NewsDatabaseSettings)(ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function

End Class
