' Exposes news operations to remote clients through the hub: deleting a story's image attachment,
' reading the edit history of a story or a bulletin, and an obsolete bulletin-info search. The
' first three resolve the caller's RemoteConnection from the SignalR connection id and delegate to
' the async call on that connection's news database. They turn refusals into a failed result with
' a message, and turn exceptions into a result built from the exception rather than letting them
' reach the client. The obsolete method only forwards to SearchNewsBulletins.
Option Strict On
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Objects
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements ICredentialsSr, IDatabaseSr, INewsSr, INewsSr6, IStationSr, ILogSr, IDirectorySr, IVoiceTracksSr, ISecuritySr, IMediaSr, IScheduleSr, IImporterGroupsSr, IOcpSr, ITasksSr, IPlayoutManager, IReportsSr, ISessionSr, IFavouritesSr, IPlayHistorySr, IAnalysisSr, IConnectionSr


#Region "INewsSr6 Implementation"

    ''' <summary>
    ''' Checks run in order: server setting, edit permission, open news database. The first that
    ''' fails returns False with its message. Permission is checked before
    ''' UpdateMessageReceivedDate, so a refused request does not refresh the connection's activity
    ''' date.
    ''' </summary>
    Public Async Function DeleteNewsStoryImageAttachment(storyReference As Integer, filename As String) As Task(Of BooleanResult) Implements INewsSr6.DeleteNewsStoryImageAttachment

        Const Debug As DebugMode = DebugMode.Functions
        ___BRDebug.EnterMethod2(Debug, "", "DeleteNewsStoryImageAttachment", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1221)

        ' This test sits outside the Try, so this path logs its own exit message and the Finally
        ' exit trace is not reached.
        If My.Application.RemoteEditServerSettings.UseNewsDatabase = False Then
            ___BRDebug.ExitMethod2(Debug, "News database access disabled", "DeleteNewsStoryImageAttachment", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1224)
            Return New BooleanResult(False, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try

            ' Any exception from here on, including one from a failed connection lookup, is caught
            ' below and reported under the couldn't-find-connection text.
            Dim CurrentRemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            ' The null-conditional chain yields Nothing if the database, user, permission set or
            ' news section is missing, and Equals(Nothing, True) is False. A missing link is
            ' therefore treated as having no permission to edit.
            If Not Equals(CurrentRemoteConnection.MyriadDatabase?.CurrentUser?.MyriadPermissions?.News?.CanEditStories, True) Then
                Return New BooleanResult(False, PlayoutStringResources.NoPermissionsToEditStoriesText)
            End If

            CurrentRemoteConnection.UpdateMessageReceivedDate()

            If CurrentRemoteConnection.MyriadNewsDatabase Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            ' The database result is passed back unchanged, message included.
            Dim Result As BooleanResult = Await CurrentRemoteConnection.MyriadNewsDatabase.DeleteStoryImageAttachmentAsync(storyReference, filename)

            Return Result

        Catch ex As Exception

            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

            ' The exception is wrapped in the result so the client receives a failure value
            ' instead of a hub error.
            Return New BooleanResult(ex)

        Finally

            ' Runs for every path that entered the Try, including the early permission and
            ' database returns, so enter and exit traces stay paired.
            ___BRDebug.ExitMethod2(Debug, "", "DeleteNewsStoryImageAttachment", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1248)

        End Try

    End Function

    ''' <summary>
    ''' No story-edit permission is checked here; only the server setting and an open news database
    ''' gate the read. A refusal returns a result holding Nothing plus a message.
    ''' </summary>
    Public Async Function ReadNewsStoryEditHistory(storyReference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem))) Implements INewsSr6.ReadNewsStoryEditHistory

        Const Debug As DebugMode = DebugMode.Functions
        ___BRDebug.EnterMethod2(Debug, "", "ReadNewsStoryEditHistory", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1255)

        If My.Application.RemoteEditServerSettings.UseNewsDatabase = False Then
            ___BRDebug.ExitMethod2(Debug, "News database access disabled", "ReadNewsStoryEditHistory", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1258)
            Return New ObjectResult(Of List(Of EditHistoryItem))(Nothing, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try

            Dim CurrentRemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' The activity date is refreshed before the database check, so a request refused for
            ' having no open news database still counts as activity.
            CurrentRemoteConnection.UpdateMessageReceivedDate()

            If CurrentRemoteConnection.MyriadNewsDatabase Is Nothing Then
                Return New ObjectResult(Of List(Of EditHistoryItem))(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            ' The result, including any failure it carries, is passed back as is.
            Dim Result As ObjectResult(Of List(Of EditHistoryItem)) = Await CurrentRemoteConnection.MyriadNewsDatabase.ReadStoryEditHistoryAsync(storyReference)

            Return Result

        Catch ex As Exception

            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

            ' The list is absent in this result, and the exception replaces a message.
            Return New ObjectResult(Of List(Of EditHistoryItem))(ex)

        Finally

            ___BRDebug.ExitMethod2(Debug, "", "ReadNewsStoryEditHistory", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1276)

        End Try

    End Function

    ''' <summary>
    ''' Same sequence as the story history read, but keyed by a bulletin reference and calling
    ''' ReadBulletinEditHistoryAsync.
    ''' </summary>
    Public Async Function ReadNewsBulletinEditHistory(reference As Integer) As Task(Of ObjectResult(Of List(Of EditHistoryItem))) Implements INewsSr6.ReadNewsBulletinEditHistory

        Const Debug As DebugMode = DebugMode.Functions
        ___BRDebug.EnterMethod2(Debug, "", "ReadNewsBulletinEditHistory", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1283)

        If My.Application.RemoteEditServerSettings.UseNewsDatabase = False Then
            ___BRDebug.ExitMethod2(Debug, "News database access disabled", "ReadNewsBulletinEditHistory", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1286)
            Return New ObjectResult(Of List(Of EditHistoryItem))(Nothing, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try

            Dim CurrentRemoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            CurrentRemoteConnection.UpdateMessageReceivedDate()

            If CurrentRemoteConnection.MyriadNewsDatabase Is Nothing Then
                ' A missing news database yields Nothing for the list together with the not-open
                ' message.
                Return New ObjectResult(Of List(Of EditHistoryItem))(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            Dim Result As ObjectResult(Of List(Of EditHistoryItem)) = Await CurrentRemoteConnection.MyriadNewsDatabase.ReadBulletinEditHistoryAsync(reference)

            Return Result

        Catch ex As Exception

            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

            Return New ObjectResult(Of List(Of EditHistoryItem))(ex)

        Finally

            ___BRDebug.ExitMethod2(Debug, "", "ReadNewsBulletinEditHistory", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 1304)

        End Try

    End Function

    ''' <summary>
    ''' Kept for older clients. It adds no checks, tracing or error handling of its own and returns
    ''' whatever SearchNewsBulletins returns for the same params.
    ''' </summary>
    <Obsolete("Use SearchNewsBulletins")>
    Public Async Function ReadNewsBulletinInfos(params As Stories.SearchStoriesParams) As Task(Of ObjectResult(Of List(Of Bulletins.BulletinInfo))) Implements INewsSr6.ReadNewsBulletinInfos

        Dim res = Await SearchNewsBulletins(params)

        Return res

    End Function

#End Region


End Class
