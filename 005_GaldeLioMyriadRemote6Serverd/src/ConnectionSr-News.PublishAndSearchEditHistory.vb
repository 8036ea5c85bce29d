Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.Common6.ObjectResult
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.SendTo
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "INewsSr implementation"
    ''' <summary>
    ''' Send an existing news story to a journalist or a news location.
    ''' </summary>
    ''' <param name="storyReference">The reference of the story to send</param>
    ''' <param name="sendToLocationId">The id of the news location to which to send the story</param>
    ''' <param name="params">The parameters required for sending the story to its new location</param>
    ''' <returns>BooleanResult containing true if successful</returns>
    Public Async Function PublishNewsStoryToSendTo(storyReference As Integer, sendToLocationId As Integer, params As SendToParams) As Task(Of BooleanResult) Implements IConnectionSr.PublishNewsStoryToSendTo
        ' This check runs before the connection lookup, so a server without the news database
        ' neither logs the request nor refreshes the activity date.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            Return New BooleanResult(False, My.Resources.PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' The activity date is refreshed before any rejection, so refused requests still count
            ' as traffic on this connection.
            connection.UpdateMessageReceivedDate()
            If connection.MyriadNewsDatabase Is Nothing Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
            ' Object.Equals against True makes Nothing anywhere in the chain (no database, user,
            ' permissions or news rights) count as a refusal, so only an explicit True lets the
            ' send go ahead.
            If Not Object.Equals(DirectCast(connection.MyriadDatabase, MyriadDatabaseBase)?.CurrentUser?.MyriadPermissions?.News?.CanEditStories, True) Then
                connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.PublishStoryValueRejectedNoEditPermissionText, storyReference), AppLogItemStruct.SourceTypeEnum.RemoteConnection, LoggingLevelEnum.Error)
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoPermissionsToEditStoriesText)
            End If

            Dim result = Await connection.MyriadNewsDatabase.PublishNewsStoryToSendToAsync(storyReference, sendToLocationId, params)
            ' A Nothing result from the send is passed back to the caller without a log entry.
            If result IsNot Nothing Then
                If result.Result = True Then
                    connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.UserValueSentStoryToLocationText, connection.MyriadUser.LoginName, storyReference, sendToLocationId), AppLogItemStruct.SourceTypeEnum.RemoteConnection, LoggingLevelEnum.Info)
                Else
                    ' A refused send is logged at Info level, the same as a success. Only a
                    ' permission refusal is logged as Error.
                    connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.UserFailedToSendStoryToLocationText, connection.MyriadUser.LoginName, storyReference, sendToLocationId), AppLogItemStruct.SourceTypeEnum.RemoteConnection, LoggingLevelEnum.Info)
                End If
            End If
            Return result
        Catch ex As Exception
            ' Every exception lands here with the same "couldn't find connection" text, whether
            ' the connection lookup, the permission chain or the send failed. The client gets the
            ' exception wrapped in the result.
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(ex)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Read all the times that a story with the given reference or any of its grouped stories was edited, in descending date order.
    ''' offset and maxCount can be used to apply paging.
    ''' </summary>
    ''' <param name="params">A <see cref="SearchNewsEditHistoryParams"/> containing parameters for the search.</param>
    ''' <returns>An ObjectResult(Of List(Of EditHistoryItem)) containing a list of <see cref="EditHistoryItem"/> objects or error information</returns>
    Public Async Function SearchNewsEditHistory(params As SearchNewsEditHistoryParams) As Task(Of ObjectResult(Of List(Of EditHistoryItem))) Implements IConnectionSr.SearchNewsEditHistory
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            ' Error results carry an empty list rather than Nothing, so callers can enumerate the
            ' value whether or not the call succeeded.
            Return New ObjectResult(Of List(Of EditHistoryItem))(New List(Of EditHistoryItem), My.Resources.PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            If connection.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of List(Of EditHistoryItem))(New List(Of EditHistoryItem), My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
            ' Searching history needs only an open news database. Unlike publishing, it checks no
            ' edit permission.
            Return Await connection.MyriadNewsDatabase.SearchNewsStoriesEditHistoryAsync(params)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of EditHistoryItem))(ex)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Read the names of all known news locations from the news database in alphabetical order.
    ''' </summary>
    ''' <returns>An ObjectResult(Of List(Of String)) containing either a list of news location names or error information</returns>
    Public Async Function ReadNewsLocationNames() As Task(Of ObjectResult(Of List(Of String))) Implements IConnectionSr.ReadNewsLocationNames
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            Return New ObjectResult(Of List(Of String))(New List(Of String), My.Resources.PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            If connection.MyriadNewsDatabase Is Nothing Then Return New ObjectResult(Of List(Of String))(New List(Of String), My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
            ' Reading location names needs only an open news database, with no edit permission
            ' check.
            Return Await connection.MyriadNewsDatabase.ReadNewsLocationNames
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of String))(ex)
        Finally
        End Try
    End Function
#End Region

End Class
