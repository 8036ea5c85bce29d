' These hub methods run on behalf of a SignalR client. Each one looks up the caller's session from
' the connection id and marks that a message was received. Each one answers with a result object
' instead of throwing. A pool track import runs as a background task: the code checks permissions,
' creates the task, registers it with the task manager, prepares it, then starts it. The GUID it
' returns identifies that task. The two Ilm requests pass straight through to the session's
' database media layer, and any exception is reported and returned as a failed result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.Common.Media.Logic
Imports GaldeLio.Common.GrpcExtensions
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Web

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements GaldeLio.MyriadRemote6.Core.News.INewsSr
    Implements GaldeLio.MyriadNewsDatabaseCore6.INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements IStationSr
    Implements MyriadTasks.ITasksSr
    Implements IConnectionSr
    Implements MyriadPlayoutCore6.Connections.RES.IDirectorySr
    Implements IImporterGroupsSr
    Implements MyriadPlayoutCore6.Connections.RES.ILogSr
    Implements MyriadPlayoutCore6.Connections.RES.IMediaSr
    Implements MyriadPlayoutCore6.Connections.RES.IScheduleSr
    Implements ISecuritySr


#Region "Media File Methods"

    ''' <summary>
    ''' Returns the new task's GUID on success. On any rejection or failure it returns Guid.Empty
    ''' with a message, or the failed step's result.
    ''' </summary>
    Public Async Function ImportPoolTrackByTask(trackId As Long, mediaId As Integer, params As MyriadMedia.ImportMediaFileParams, callbackId As Integer) As Task(Of GuidResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ImportPoolTrackByTask
        Try
            Dim fromSession = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            fromSession.UpdateMessageReceivedDate()

            Dim metricProps As New Dictionary(Of String, String)

            ' The station-level editing check runs before the login check. A station without
            ' remote media editing is refused and logged even when no user is logged in.
            If fromSession.CanRemoteEditMedia = False Then
                fromSession.AddToLog(String.Format(My.Resources.MediaSourceResources.CannotImportPromoOnlyTrack0Into1MediaEditingNotEnabledForStationText, trackId, mediaId), AppLogItemStruct.SourceTypeEnum.Schedule)
                Return New GuidResult(Guid.Empty, My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If

            If fromSession.MyriadUser Is Nothing Then
                Return New GuidResult(Guid.Empty, My.Resources.PlayoutStringResources.UserNotLoggedInText)
            End If

            ' Only the destination media item is checked for edit rights; the pool track itself is
            ' not checked here.
            If DbCoreShared.CanEditMediaItem(mediaId, fromSession.MyriadUser, True) = False Then
                fromSession.AddToLog(String.Format(My.Resources.MediaSourceResources.RejectedImportPromoOnlyTrack0To1UserDoesNotHavePermissionsToEditDestinationItemText, trackId, mediaId), AppLogItemStruct.SourceTypeEnum.Schedule)
                Return New GuidResult(Guid.Empty, String.Format(My.Resources.PlayoutStringResources.NoPermissionsToEditDestinationMediaItemValueText, mediaId))
            End If

            fromSession.AddToLog(String.Format(My.Resources.MediaSourceResources.ImportingPromoOnlyTrackMediaFile0IntoByTaskText, trackId, mediaId), AppLogItemStruct.SourceTypeEnum.Schedule, RemoteLogging.LoggingLevelEnum.Full)

            ' The Or keeps whatever flags the caller set and adds LeaveSourceFile. This changes
            ' the params object the caller passed in, which later goes into the task parameters.
            params.Flags = params.Flags Or ImportMediaFileParams.ImportFlags.LeaveSourceFile

            ' The task is created from this session and the caller's callbackId.
            Dim newTask As ImportMediaMyriadTask = Await CreateConnectionMyriadTaskAsync(Of ImportMediaMyriadTask)(fromSession, callbackId, True)

            ' The task must be registered with the manager before it is prepared. If adding fails,
            ' nothing has been registered yet, so the code simply returns.
            Dim addResult = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(newTask)
            If addResult.Result = False Then
                Return New GuidResult(addResult)
            End If

            ' The pool track is named by a prefixed filename, not a path. For example, trackId
            ' 1234 becomes "POOL:1234".
            Dim taskParams As New ImportMediaMyriadTask.ImportMediaTaskParams With {
                .Filename = "POOL:" & trackId.ToString(),
            .MediaId = mediaId,
            .ImportParams = params,
            .DeleteSourceFileOnSuccess = True
        }

            ' If preparation fails, the already registered task is removed so it does not stay in
            ' the manager unstarted.
            Dim prepResult = Await newTask.PrepareTaskAsync(taskParams, RemoteEditEngine.Current.TaskManager)
            If prepResult.Result = False Then
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(newTask.TaskGuid)
                Return New GuidResult(prepResult)
            End If

            ' StartTask is called without Await. Its result is only checked after the metrics are
            ' sent.
            Dim sta = newTask.StartTask()

            metricProps("SourceType") = "MediaFile"
            ' CStr on a Boolean gives "True" or "False".
            metricProps("ConnectionHasNewsDatabase") = CStr(fromSession.MyriadNewsDatabase IsNot Nothing)

            ' The event is tracked before the start result is checked, so failed starts are
            ' counted too.
            _Metrics.TrackEvent("ImportMediaItem", metricProps, Nothing)

            If sta.Result Then
                Return New GuidResult(newTask.TaskGuid)
            Else
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(newTask.TaskGuid)
                Return New GuidResult(sta)
            End If

        Catch ex As Exception
            ' The same "couldn't find connection" text is used for any exception. The string
            ' ReportError returns becomes the message of the failed result.
            Dim sErr = ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New GuidResult(sErr, ex)
        End Try
    End Function
    Public Async Function RequestIlmUserInfo() As Task(Of ObjectResult(Of IlmClient.UserInfo)) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.RequestIlmUserInfo
        Try
            Dim fromSession = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            fromSession.UpdateMessageReceivedDate()

            ' CancellationToken.None means the client cannot cancel this lookup. The database
            ' layer's result is returned unchanged.
            Return Await fromSession.MyriadDatabase.Media.RequestIlmUserInfoAsync(CancellationToken.None)
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of IlmClient.UserInfo)(ex)
        End Try
    End Function

    Public Async Function RequestIlmTrackInfo(ilmId As IlmClient.IlmTrackIdentifier) As Task(Of ObjectResult(Of IlmClient.AssetsResultDto)) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.RequestIlmTrackInfo
        Try
            Dim fromSession = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            fromSession.UpdateMessageReceivedDate()

            Return Await fromSession.MyriadDatabase.Media.RequestIlmTrackInfoAsync(ilmId, CancellationToken.None)
        Catch ex As Exception
            ' A lookup failure ends up here just like a request failure, and the caller gets a
            ' result that wraps the exception.
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of IlmClient.AssetsResultDto)(ex)
        End Try
    End Function


#End Region

End Class
