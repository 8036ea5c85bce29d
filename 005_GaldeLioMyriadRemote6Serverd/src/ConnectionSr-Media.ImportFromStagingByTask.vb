' Two hub methods queue the import of a file already in the caller's own staging folder into an
' existing media item, one for media files and one for transport files. Each finds the caller's
' RemoteConnection from the SignalR connection id. It then checks, in order, that remote media
' editing is enabled, that a user is logged in and that the user may edit the target item, and
' only then builds and checks the staged path. The import task is added to the shared task
' manager, prepared and started, and is removed again if preparing or starting fails. The client
' gets the task Guid or an error result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of GaldeLio.MyriadRemote6.Core.ICallbackSr)
    Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr, GaldeLio.MyriadPlayoutCore6.ICredentialsSr, GaldeLio.MyriadRemote6.Core.IDatabaseSr, GaldeLio.MyriadRemote6.Core.IFavouritesSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, GaldeLio.MyriadNewsDatabaseCore6.INewsSr6, GaldeLio.MyriadRemote6.Core.IOcpSr, GaldeLio.MyriadRemote6.Core.IPlayHistorySr, GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, GaldeLio.MyriadRemote6.Core.IReportsSr, GaldeLio.MyriadRemote6.Core.IAnalysisSr, GaldeLio.MyriadRemote6.Core.ISessionSr, GaldeLio.MyriadPlayoutCore6.IStationSr, GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr, GaldeLio.MyriadRemote6.Core.IConnectionSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr, GaldeLio.MyriadRemote6.Core.IImporterGroupsSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr, GaldeLio.MyriadRemote6.Core.ISecuritySr


#Region "Server import media"
    'Media items
    ''' <summary>
    ''' Imports a media file from the staging directory into a media file in the repository
    ''' </summary>
    ''' <param name="filename">Filename of the imported media file (with extension relative to the staging directory)</param>
    ''' <param name="mediaId">Media id of the media object</param>
    ''' <param name="params">Mandatory/manditory</param>
    ''' <param name="callbackId">Id of the task, if tasks are used</param>
    Public Async Function ImportMediaFileFromStagingByTask(filename As String, mediaId As Integer, params As MyriadMedia.ImportMediaFileParams, callbackId As Integer) As Task(Of GuidResult) Implements IMediaSr.ImportMediaFileFromStagingByTask
        Try
            Dim rc As RemoteConnection = Nothing
            ' If no connection is found for this id and rc stays Nothing, the next line throws and
            ' the outer Catch turns that into an error result.
            rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()
            Dim logEventDictionary = New Dictionary(Of String, String)

            ' The cheap station-level check comes first, so a station without remote editing never
            ' reaches the per-item permission query.
            If Not rc.CanRemoteEditMedia Then
                rc.AddToLog(String.Format(CannotImportMediaFileIntoMediaEditingNotEnabledForStationText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.IMyriadConnectionCallbackSr_AddToLog, LoggingLevelEnum.Standard)
                Return New GuidResult(Guid.Empty,
                                          My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If


            If rc.MyriadUser Is Nothing Then Return New GuidResult(Guid.Empty, UserNotLoggedInText)

            ' Permission is checked against the destination item, so a user can only overwrite
            ' media they are allowed to edit.
            If Not DbCoreShared.CanEditMediaItem(mediaId, rc.MyriadUser, True) Then
                rc.AddToLog(String.Format(RejectedImportStagedMediaFileToValueNoPermissionsToEditDestinationItemText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.IMyriadConnectionCallbackSr_AddToLog, LoggingLevelEnum.Standard)
                Return New GuidResult(Guid.Empty, String.Format(NoPermissionsToEditDestinationMediaItemValueText, mediaId))
            End If

            'The user id is the session id
            Dim subDirectory As String = rc.SessionId.Replace("urn:uuid:", "")
            ' Each session has its own subfolder, named by the session id without its "urn:uuid:"
            ' prefix. For example, a SessionId of "urn:uuid:abc" gives StagingDirectory\abc, so
            ' clients cannot reach each other's uploads.
            Dim userStagingDirectory As String = IO.Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, subDirectory)
            Dim fullPath As String = IO.Path.Combine(userStagingDirectory, filename)
            ' The filename comes from the client and may hold ".." or a rooted path. The request
            ' is refused before any file is touched when IsStagedFileWithinFolder returns False.
            If Not IsStagedFileWithinFolder(userStagingDirectory, fullPath) Then
                Return New GuidResult(Guid.Empty, "Invalid filename")
            End If
            Dim importMyriadTask As ImportMediaMyriadTask
            Dim taskParams As ImportMediaMyriadTask.ImportMediaTaskParams

            Try
                ' Extension and size only feed the metrics event. If reading them throws, for
                ' example because the file is missing, the exception is swallowed and those keys
                ' are simply absent, so the import still goes ahead.
                logEventDictionary("originalFileExtension") = IO.Path.GetExtension(fullPath)
                logEventDictionary("originalFileSize") = ToInvariantString(GetFileLength(fullPath))
            Catch ex As Exception

            End Try

            rc.AddToLog(String.Format(ImportingStagedMediaFileIntoValueByTaskText, fullPath, mediaId),
                GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.IMyriadConnectionCallbackSr_AddToLog, LoggingLevelEnum.Verbose)

            ' Or keeps whatever flags the caller set and adds DeleteSourceAfter, so the staged
            ' copy is removed after import. deleteSourceFileOnSuccess below asks for the same
            ' thing at task level.
            params.Flags = params.Flags Or MyriadMedia.ImportMediaFileParams.ImportFlags.DeleteSourceAfter

            'Create the import task
            importMyriadTask = Await CreateConnectionMyriadTaskAsync(Of ImportMediaMyriadTask)(rc, callbackId, True)

            'Can we start adding the task
            Dim result As BooleanResult
            ' The task is registered before it is prepared. If registration fails there is nothing
            ' to undo, so the result is returned as is.
            result = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(importMyriadTask)
            If Not result.Result Then
                Return New GuidResult(result)
            End If

            ' The full, already-validated path is passed on, not the client's relative filename.
            taskParams = New ImportMediaMyriadTask.ImportMediaTaskParams() With {
                .Filename = fullPath,
                .MediaId = mediaId,
                .ImportParams = params,
                .deleteSourceFileOnSuccess = True
            }

            'Can we prepare the task
            result = Await importMyriadTask.PrepareTaskAsync(taskParams, RemoteEditEngine.Current.TaskManager)
            ' From here on the task is known to the task manager, so every failure must remove it
            ' by TaskGuid, or an unprepared task would be left behind.
            If Not result.Result Then
                'No, then remove it from the task manager and stop here
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(importMyriadTask.TaskGuid)
                Return New GuidResult(result)
            End If

            ' StartTask is synchronous and only reports whether the task could be started; the
            ' import itself runs as the task.
            result = importMyriadTask.StartTask()

            ' The metrics event is sent whether or not the start succeeded.
            logEventDictionary("SourceType") = "MediaFile"
            ' CStr on a Boolean gives "True" or "False".
            logEventDictionary("ConnectionHasNewsDatabase") = CStr(rc.MyriadNewsDatabase IsNot Nothing)
            _Metrics.TrackEvent("ImportMediaItem", logEventDictionary, Nothing)

            If result.Result Then
                ' On success the client gets the TaskGuid, which it can use to follow the running
                ' import.
                Return New GuidResult(importMyriadTask.TaskGuid)
            Else
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(importMyriadTask.TaskGuid)
                Return New GuidResult(result)
            End If
        Catch ex As Exception
            ' Any exception, including a missing connection, ends up here. The error id from
            ' ReportError goes back to the client with the exception.
            Dim errId As String = ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New GuidResult(errId, ex)
        End Try
    End Function

    ''' <summary>
    ''' Imports a transport file from the staging directory into a media file in the repository
    ''' </summary>
    ''' <param name="filename">Filename of the imported transport file (with extension relative to the staging directory)</param>
    ''' <param name="mediaId">Media id of the media object</param>
    ''' <param name="params">Mandatory/manditory</param>
    ''' <param name="callbackId">Id of the task, if tasks are used</param>
    Public Async Function ImportTransportFileFromStagingByTask(filename As String, mediaId As Integer, params As MyriadMedia.ImportTransportFileParams, callbackId As Integer) As Task(Of GuidResult) Implements IMediaSr.ImportTransportFileFromStagingByTask
        Try
            Dim rc As RemoteConnection = Nothing
            rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()
            ' Unlike the media-file path, the request itself is logged at Standard level before
            ' any check runs.
            rc.AddToLog(String.Format(RequestToImportTransportFileIntoValueByTaskText, filename, mediaId),
             GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.IMyriadConnectionCallbackSr_AddToLog, LoggingLevelEnum.Standard)

            Dim logEventDictionary = New Dictionary(Of String, String)

            If Not rc.CanRemoteEditMedia Then
                rc.AddToLog(String.Format(CannotImportTransportFileIntoMediaEditingNotEnabledForStationText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.IMyriadConnectionCallbackSr_AddToLog, LoggingLevelEnum.Standard)
                Return New GuidResult(Guid.Empty,
                                  My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If

            ' This is the same check as in the media-file method, but with a literal message
            ' instead of the resource string.
            If rc.MyriadUser Is Nothing Then Return New GuidResult(Guid.Empty, "User not logged in")

            If Not DbCoreShared.CanEditMediaItem(mediaId, rc.MyriadUser, True) Then
                rc.AddToLog(String.Format(RejectedImportStagedTransportFileToValueNpPermissionsToEditDestinationItemText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.IMyriadConnectionCallbackSr_AddToLog, LoggingLevelEnum.Standard)
                Return New GuidResult(Guid.Empty, String.Format(NoPermissionsToEditDestinationMediaItemValueText, mediaId))
            End If

            'The user id is the session id
            Dim subDirectory As String = rc.SessionId.Replace("urn:uuid:", "")
            ' Same per-session layout as for media files: StagingDirectory plus the session id
            ' with its "urn:uuid:" prefix stripped.
            Dim userStagingDirectory As String = IO.Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, subDirectory)
            Dim fullPath As String = IO.Path.Combine(userStagingDirectory, filename)
            ' As before, a path that resolves outside the session folder is refused before any
            ' metrics read or task creation.
            If Not IsStagedFileWithinFolder(userStagingDirectory, fullPath) Then
                Return New GuidResult(Guid.Empty, "Invalid filename")
            End If

            Try
                logEventDictionary("originalFileExtension") = IO.Path.GetExtension(fullPath)
                logEventDictionary("originalFileSize") = ToInvariantString(GetFileLength(fullPath))
            Catch ex As Exception

            End Try

            Dim importMyriadTask As ImportMediaMyriadTask
            Dim taskParams As ImportMediaMyriadTask.ImportMediaTaskParams

            ' The flag comes from the ImportTransportFileParams enum, not the media one, because
            ' params has that type here.
            params.Flags = params.Flags Or MyriadMedia.ImportTransportFileParams.ImportFlags.DeleteSourceAfter

            'Create the import task
            importMyriadTask = Await CreateConnectionMyriadTaskAsync(Of ImportMediaMyriadTask)(rc, callbackId, True)

            'Can we start adding the task
            Dim result As BooleanResult
            ' Both import kinds use the same ImportMediaMyriadTask type. Only the type of
            ' ImportParams set below tells them apart.
            result = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(importMyriadTask)
            If Not result.Result Then
                Return New GuidResult(result)
            End If

            taskParams = New ImportMediaMyriadTask.ImportMediaTaskParams() With {
                .Filename = fullPath,
                .MediaId = mediaId,
                .deleteSourceFileOnSuccess = True,
                .ImportParams = params
            }

            'Can we prepare the task
            result = Await importMyriadTask.PrepareTaskAsync(taskParams, RemoteEditEngine.Current.TaskManager)
            ' If preparation fails, the task is removed from the manager, just as in the
            ' media-file method.
            If Not result.Result Then
                'No, then remove it from the task manager and stop here
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(importMyriadTask.TaskGuid)
                Return New GuidResult(result)
            End If

            ' StartTask is called without parentheses here, which in Visual Basic is the same call
            ' as StartTask().
            result = importMyriadTask.StartTask

            ' SourceType separates transport imports from media imports under the shared
            ' "ImportMediaItem" event name.
            logEventDictionary("SourceType") = "TransportFile"
            logEventDictionary("ConnectionHasNewsDatabase") = CStr(rc.MyriadNewsDatabase IsNot Nothing)
            _Metrics.TrackEvent("ImportMediaItem", logEventDictionary, Nothing)

            If result.Result Then
                Return New GuidResult(importMyriadTask.TaskGuid)
            Else
                ' A task that failed to start is removed so that it does not stay registered.
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(importMyriadTask.TaskGuid)
                Return New GuidResult(result)
            End If
        Catch ex As Exception
            ' Any exception in this method is reported under the same "couldn't find connection"
            ' text, whatever its cause.
            Dim errId As String = ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New GuidResult(errId, ex)
        End Try
    End Function

    ''' <summary>
    ''' Both paths are compared in full, absolute form, so relative segments such as ".." are
    ''' resolved before the prefix test.
    ''' </summary>
    Private Shared Function IsPathWithinDirectory(directory As String, path As String) As Boolean
        Dim baseFull As String = IO.Path.GetFullPath(directory)
        ' The trailing separator stops sibling folders from matching. Without it, base "C:\s\abc"
        ' would accept "C:\s\abcd\f.wav". With it, the directory path itself, which GetFullPath
        ' returns with no trailing separator, gives False.
        If Not baseFull.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
            baseFull &= IO.Path.DirectorySeparatorChar
        End If
        Dim pathFull As String = IO.Path.GetFullPath(path)
        ' The comparison is ordinal and ignores case, so "C:\S\ABC\x" counts as inside "c:\s\abc".
        Return pathFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region


End Class
