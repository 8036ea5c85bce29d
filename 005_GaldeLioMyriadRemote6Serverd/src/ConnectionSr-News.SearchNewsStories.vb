' Answers a remote client's news story search. It finds the caller's connection from the SignalR
' connection id and refuses the request if the station lacks remote news access or no news
' database is open. It fills in a default result limit, then awaits the news database search. Each
' returned story and its media attachments go through NullifyStringField before the results go
' back to the client.
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Common6
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements Core.News.INewsSr
    Implements INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements IStationSr
    Implements Core.MyriadTasks.ITasksSr
    Implements IConnectionSr
    Implements IImporterGroupsSr
    Implements IDirectorySr
    Implements ILogSr
    Implements IScheduleSr
    Implements IMediaSr
    Implements ISecuritySr

#Region "Domain-specific methods"

    Public Async Function SearchNewsStories( _
        ByVal params As SearchStoriesParams) As _
        Task(Of INewsDatabase.SearchNewsStoriesResults) _
        Implements INewsSr6.SearchNewsStories

        Try
            BRDebug.EnterMethod(DebugMode.Inner)

            Try
                ' The connection is looked up by the SignalR connection id of the current call,
                ' and its last-message date is refreshed before any check, so even rejected
                ' requests count as activity.
                Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                connection.UpdateMessageReceivedDate()

                ' The feature check comes before the database check, so a station without remote
                ' news access gets the feature message even when no news database is open.
                If Not connection.CanRemoteAccessMyriadNews Then Return New _
                    INewsDatabase.SearchNewsStoriesResults _
                    (Nothing, RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText) _
                        .ReportDebugResult(DebugMode.Inner, "Does not have Myriad News feature")

                If connection.MyriadNewsDatabase Is Nothing Then Return New _
                    INewsDatabase.SearchNewsStoriesResults _
                    (Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)

                ' A MaxResults of zero is replaced by the station's remote search limit from the
                ' main database settings. For example, a request with MaxResults 0 and a limit
                ' setting of 200 runs the search with 200.
                If params.MaxResults = 0 Then _
                    params.MaxResults = connection.MyriadDatabase.DatabaseSettings.Remote.LimitSearchResultsCount


                Dim results As INewsDatabase.SearchNewsStoriesResults =  _
                        Await connection.MyriadNewsDatabase.SearchStoriesAsync( _
    params)

                ' The null-conditional skips the clean-up when either the results object or its
                ' story list is Nothing.
                If results?.Result IsNot Nothing Then
                    For Each oStory In results.Result
                        NullifyStringField(oStory.Title)
                        NullifyStringField(oStory.Author)
                        NullifyStringField(oStory.Used)
                        NullifyStringField(oStory.ApprovedBy)

                        ' Attachments are optional per story, so the inner loop runs only when the
                        ' collection exists.
                        If oStory.MediaAttachments IsNot Nothing Then
                            For Each mediaAttachment In oStory.MediaAttachments
                                NullifyStringField(mediaAttachment.Title)
                                NullifyStringField(mediaAttachment.Artist)
                            Next
                        End If

                        ' Each story is marked as not edited, so the client receives it in an
                        ' unedited state.
                        oStory.IsEdited = False
                    Next
                End If

                Return results.ReportDebugResult(DebugMode.Inner)
            Catch e As Exception
                ' Any exception from the lookup, the checks or the search becomes a result with no
                ' stories and the exception message, logged with the connection-not-found text.
                Return New INewsDatabase.SearchNewsStoriesResults(Nothing, e.Message).ReportDebugError(DebugMode.Inner, ,
                                                                                   RESStringResources.
                                                                                       CouldntFindConnectionErrorText)

            End Try
        Finally
            BRDebug.ExitMethod(DebugMode.Inner)
        End Try
    End Function

#End Region
End Class
