' Two hub methods answer the client identified by the hub context's connection id, and each starts
' by finding that client's remote connection and refreshing its message-received date. The first
' resolves a station's playout log and hands it, with an hour range and the caller's reference, to
' the connection to register for log change notifications. The second checks that the caller is
' logged in, then builds a task that removes itself when it ends, prepares it with the given
' parameters, registers it with the task manager and starts it without waiting. Exceptions are
' reported and returned as failed results rather than thrown to the client.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCoreGrpc6.MediaEngineGrpc
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Extensions
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Interfaces
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json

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
    Implements GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements IStationSr
    Implements ITasksSr
    Implements IConnectionSr
    Implements IDirectorySr
    Implements IImporterGroupsSr
    Implements ILogSr
    Implements IMediaSr
    Implements IScheduleSr
    Implements ISecuritySr

#Region " ILog Interface "

    ''' <summary> Requests notification of changes to the log. </summary>
    Public Async Function RequestLogChangeNotificationAsync(stationId As Integer, startHourUtc As Date, endHourUtc As Date, notificationReference As Integer) As Task(Of BooleanResult) Implements ILogSr.RequestLogChangeNotificationAsync

        Const Method As String = "RequestLogChangeNotificationAsync"
        Const _debugLevel As DebugMode = RESDebugEventCodes.ConnectionSrLogsMethods

        BRDebug.EnterMethod2(_debugLevel, $"stationId: {stationId}, start: {startHourUtc}, end: {endHourUtc}", Method)

        Try

            ' Any failure from here on, including an unknown connection id, ends in the catch
            ' block, which reports it with the couldn't-find-connection text.
            Dim _remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            _remoteConnection.UpdateMessageReceivedDate()

            ' -1 stands for the caller's own station: with -1 passed and a connection on station
            ' 12, the log of station 12 is used.
            If stationId = -1 Then stationId = _remoteConnection.StationId

            Dim _log = Me.GetPlayoutLog(stationId)

            ' The notification reference is passed through unchanged, so the client can match
            ' later notifications to this request.
            Dim _result = Await _remoteConnection.RequestLogChangeNotificationAsync(_log, startHourUtc, endHourUtc, notificationReference)

            BRDebug.Append($"result: '{_result.ToString}'", _debugLevel)

            Return _result

        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(False, ex)
        Finally
            ' Runs on every exit, normal or exceptional, so debug enter and exit entries stay
            ' paired.
            BRDebug.ExitMethod2(_debugLevel, "", Method)
        End Try

    End Function

#End Region

#Region " ILogging Interface "

    Public Async Function PublishLogHourToMixcloud(params As PublishLogHourToMixcloudMyriadTask.PublishLogHourToMixcloudTaskParams) As Task(Of GuidResult) Implements ILogSr.PublishLogHourToMixcloud

        Const _terminalMethodName As String = "PublishLogHourToMixcloud"
        Const _debugEventCode As DebugMode = RESDebugEventCodes.ConnectionSrLogsMethods

        BRDebug.EnterMethod2(_debugEventCode, "", _terminalMethodName)

        ' Awaiting an already completed task does not yield, so the code below runs synchronously
        ' up to its first real await.
        Await Task.CompletedTask

        Try

            Dim _remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            _remoteConnection.UpdateMessageReceivedDate()

            ' A missing user gives Nothing through the null-conditional operator and counts as not
            ' logged in, while a user that is not a Contact makes CType throw and lands in the
            ' catch block.
            If _remoteConnection.DirectoryDatabase Is Nothing OrElse
                CType(_remoteConnection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                Dim _failMessage As String = "Not logged in"
                BRDebug.Append(_failMessage, _debugEventCode)
                ' Nothing as the Guid argument gives Guid.Empty, the same empty id the other
                ' failure paths return.
                Return New GuidResult(Nothing, My.Resources.GeneralResources.NotLoggedInText)
            Else
                ' Create a new task.
                Dim _task As PublishLogHourToMixcloudMyriadTask = Await CreateConnectionMyriadTaskAsync(Of PublishLogHourToMixcloudMyriadTask)(_remoteConnection, 0, True)

                ' Removal on cancel, completion and failure alike keeps the task from staying in
                ' the manager once it has finished in any way.
                _task.AutoRemoveOnCancelled = True
                _task.AutoRemoveOnCompletion = True
                _task.AutoRemoveOnFailed = True

                _task.CreatorLoginName = CType(_remoteConnection.MyriadUser, Contact).LoginName
                _task.CreatorContactReference = CType(_remoteConnection.MyriadUser, Contact).Reference

                ' Add the task to the manager.
                Dim _prepareTaskResult As BooleanResult = Await _task.PrepareTaskAsync(params, RemoteEditEngine.Current.TaskManager)

                ' A task that fails preparation is never added to the manager, so nothing needs
                ' undoing.
                If _prepareTaskResult.Result = False Then
                    Return New GuidResult(Guid.Empty, _prepareTaskResult.FailOrExceptionMessage())
                Else
                    Dim _addTaskResult As BooleanResult = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(_task)

                    If _addTaskResult.Result = False Then
                        Return New GuidResult(Guid.Empty, _addTaskResult.FailOrExceptionMessage())
                    Else
                        ' The returned task is not awaited, so the client gets the guid at once
                        ' and follows the work by that id.
                        Task.Run(AddressOf _task.ExecuteAsync)

                        Return New GuidResult(_task.TaskGuid)
                    End If
                End If

            End If

        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            ' This overload carries only the exception, unlike the failure paths above, which pass
            ' Guid.Empty with a message.
            Return New GuidResult(ex)
        Finally
            BRDebug.ExitMethod2(_debugEventCode, "", _terminalMethodName)
        End Try

    End Function

#End Region

End Class
