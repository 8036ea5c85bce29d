' These hub methods queue two long-running jobs for the calling client: mixing down a log hour to
' audio, and refreshing a station's log. Each looks up the caller's RemoteConnection by SignalR
' connection id and stamps its message-received time. It then checks login, database and
' permission state, and builds a task through CreateConnectionMyriadTaskAsync. The task is
' prepared with its parameters, registered with the shared TaskManager and started. The task Guid
' is returned so the client can follow it, and every failure comes back as a GuidResult with a
' message rather than as a thrown exception.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Scheduling
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.LogHourMixdownMyriadTask
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks.RefreshLogMyriadTask

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of GaldeLio.MyriadRemote6.Core.ICallbackSr)
    Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr, GaldeLio.MyriadPlayoutCore6.ICredentialsSr, GaldeLio.MyriadRemote6.Core.IDatabaseSr,
               GaldeLio.MyriadRemote6.Core.IFavouritesSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, GaldeLio.MyriadNewsDatabaseCore6.INewsSr6,
               GaldeLio.MyriadRemote6.Core.IOcpSr, GaldeLio.MyriadRemote6.Core.IPlayHistorySr, GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager,
               GaldeLio.MyriadRemote6.Core.IReportsSr, GaldeLio.MyriadRemote6.Core.IAnalysisSr, GaldeLio.MyriadRemote6.Core.ISessionSr,
               GaldeLio.MyriadPlayoutCore6.IStationSr, GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr, GaldeLio.MyriadRemote6.Core.IConnectionSr,
               GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr, GaldeLio.MyriadRemote6.Core.IImporterGroupsSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr,
               GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr, GaldeLio.MyriadRemote6.Core.ISecuritySr

    ''' <summary>
    ''' Both a directory database and directory permissions must exist before any task is built, and
    ''' a Guid.Empty result tells the client nothing was queued.
    ''' </summary>
    Public Async Function MixdownLogHour(params As LogHourMixdownTaskParams) As Task(Of GuidResult) Implements Core.IConnectionSr.MixdownLogHour
        DebugMode.EnterMethod
        Await Task.CompletedTask
        Try
            Dim myCon = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            myCon.UpdateMessageReceivedDate
            
            If myCon.DirectoryDatabase Is Nothing OrElse myCon.MyriadUser?.DirectoryPermissions Is Nothing Then
                Append("Not logged in")
                Return New GuidResult(Guid.Empty, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If
            
            If myCon.MyriadDatabase Is Nothing Then
                Append("No DB open")
                Return New GuidResult(Guid.Empty, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoDatabaseOpenedText)
            End If
            
            ' The storage check runs only when params.MediaId is positive, so a MediaId of 0 skips
            ' it and never queries storage.
            If params.MediaId > 0 AndAlso False = Await myCon.MyriadDatabase.Media.CheckHasAvailableMediaStorageAsync() Then
                DebugMode.ExitMethod("No available Media Storage")
                Return New GuidResult With {.FailMessage = Localisation.My.Resources.GeneralResources.CannotUploadContentNoAvailableSpaceErrorText}
            End If
            
            ' A callback id of 0 is passed here, whereas RefreshLogByTask passes the client's
            ' callbackId through.
            Dim newTask = Await CreateConnectionMyriadTaskAsync(Of LogHourMixdownMyriadTask)(myCon, 0, True)
            With newTask
                .AutoRemoveOnCancelled = True
                .AutoRemoveOnCompletion = True
                .AutoRemoveOnFailed = True
                .CreatorLoginName = myCon.MyriadUser.LoginName
                .CreatorContactReference = myCon.MyriadUser.Reference
                
                ' For staging output the client's Filepath is overwritten with a fresh name in the
                ' configured staging directory, such as LogMixdown-<new Guid>.wav, so two mixdowns
                ' queued together get different files.
                If params.DestinationType = DestinationTypeEnum.Staging Then
                    params.Filepath = System.IO.Path.Combine(RemoteEditEngine.Current.RESSettings.StagingDirectory,
                                                             $"LogMixdown-{Guid.NewGuid()}.wav")
                End If
            End With
            
            
            ' Preparation happens before the task is added to the manager, so a failed prepare
            ' leaves nothing registered and needs no clean-up.
            Dim prepTask = Await newTask.PrepareTaskAsync(params, RemoteEditEngine.Current.TaskManager)
            If Not prepTask.Result Then Return New GuidResult(Guid.Empty, prepTask.FailOrExceptionMessage)
            
            ' If registration fails the prepared task is simply dropped and never started.
            Dim addTask = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(newTask)
            If Not addTask.Result Then Return New GuidResult(Guid.Empty, addTask.FailOrExceptionMessage)
            
            #Disable Warning BC42105 ' Function doesn't return a value on all code paths

            Task.Run(Async Function()
                         newTask.StartTask()
                     End Function)
            Return New GuidResult(newTask.TaskGuid, "")
            #Enable Warning BC42105 ' Function doesn't return a value on all code paths
        Catch ex As Exception
            ' Any exception from the lookup or the task steps is reported and turned into a failed
            ' GuidResult instead of reaching the SignalR caller.
            ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New GuidResult(ex)
        Finally
            DebugMode.ExitMethod
        End Try
    End Function
    
    Public Async Function RefreshLogByTask(stationId As Integer,
                                           callbackId As Integer,
                                           params As LogRefreshParams) As Task(Of GuidResult) Implements Core.IConnectionSr.RefreshLogByTask
        DebugMode.EnterMethod
        ' A missing params object is rejected before the Try, so this path never touches the
        ' connection.
        If params Is Nothing Then
            DebugMode.ExitMethod("No params supplied")
            Return New GuidResult(Guid.Empty, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParamsSuppliedText)
        End If
        Try
            Dim myCon As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            myCon.UpdateMessageReceivedDate()
            
            If myCon.MyriadDatabase Is Nothing Then
                Append("No DB open")
                Return New GuidResult(Guid.Empty, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoDatabaseOpenedText)
            End If
            
            ' Only negative station ids are rejected; 0 passes through.
            If stationId < 0 Then
                Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
                Return New GuidResult(Guid.Empty, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
            End If
            
            ' The null-conditional chain treats a missing user, permission set or log permission
            ' set alike as not logged in, which lets the next check dereference Log without a null
            ' test.
            If myCon.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Append("Not logged in")
                Return New GuidResult(Guid.Empty, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If
            
            If Not myCon.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely Then
                Append("Doesn't have CanMassEditLogRemotely permissions")
                Return New GuidResult(Guid.Empty, MyriadDatabaseCore6.My.Resources.DatabaseResources.YouDontHaveCorrectPermissionsToRefreshLogRemotelyText)
            End If
            
            ' Only one refresh may be in progress per station: if the manager already holds
            ' scheduling tasks for stationId, their Guids are returned in RelatedGuids alongside
            ' the failure message.
            Dim existingTasks = RemoteEditEngine.Current.TaskManager.GetExistingSchedulingTasks(stationId)
            If existingTasks.Any Then Return New GuidResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.RefreshLogAlreadyUnderwayText,
                                                                  .RelatedGuids = existingTasks}
            ' Unlike the mixdown, this task is registered before it is prepared, so a failed
            ' prepare or start must remove it again.
            Dim myTask = Await CreateConnectionMyriadTaskAsync(Of RefreshLogMyriadTask)(myCon, callbackId, True)
            Dim addTaskResult = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(myTask)
            
            If Not addTaskResult.Result Then Return New GuidResult(addTaskResult)
            
            Dim taskParams As New RefreshLogTaskParams() With {.RefreshParams = params,
                                                               .StationId = stationId}
            
            ' The refresh parameters are given the first action of the task's progress list, so
            ' progress reported by the refresh appears against the task; this is the action just
            ' added when the list was empty.
            myTask.Progress.AddAction(Localisation.My.Resources.GeneralResources.RefreshLogText)
            taskParams.RefreshParams.Progress = myTask.Progress.Actions.FirstOrDefault
            
            Dim prepTask = Await myTask.PrepareTaskAsync(taskParams, RemoteEditEngine.Current.TaskManager)
            If Not prepTask.Result Then
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(myTask.TaskGuid)
                Return New GuidResult(prepTask)
            End If
            
            ' Here StartTask is called directly and its result checked, so a start failure is
            ' reported to the client and the task is unregistered.
            Dim startTask = myTask.StartTask()
            If startTask.Result Then Return New GuidResult(myTask.TaskGuid)
            Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(myTask.TaskGuid)
            Return New GuidResult(startTask)

        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New GuidResult(ex)
        Finally
            DebugMode.ExitMethod
        End Try
    End Function
End Class
