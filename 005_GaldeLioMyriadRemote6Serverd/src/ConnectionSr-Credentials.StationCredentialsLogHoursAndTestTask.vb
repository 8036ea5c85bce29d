Imports System.Data.SqlClient
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadDatabaseCore6.Credentials
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR.Common
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR.Common.EditEngine


Partial Public Class ConnectionSr
    Inherits Hub(Of Core.ICallbackSr)
    Implements Core.IVoiceTracksSr, MyriadPlayoutCore6.ICredentialsSr, MyriadRemote6.Core.IDatabaseSr, Core.IFavouritesSr, Core.News.INewsSr, MyriadNewsDatabaseCore6.INewsSr6, Core.IOcpSr, Core.IPlayHistorySr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, Core.IReportsSr, Core.IAnalysisSr, Core.ISessionSr, MyriadPlayoutCore6.IStationSr, Core.MyriadTasks.ITasksSr, Core.IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, Core.IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, Core.ISecuritySr

#Region "    Read"

    ''' <summary>
    ''' The checks run in a fixed order: remote administration enabled, then logged in, then
    ''' CanEditDatabaseSettings. Only after all three pass does storage read the credentials.
    ''' includeSecrets is passed to storage unchanged.
    ''' </summary>
    Public Async Function ReadStationCredentials(stationId As Integer, credentialType As MyriadDatabaseCore6.Credentials.CredentialTypeEnum, includeSecrets As Boolean) As Task(Of GaldeLio.Common6.ObjectResult(Of List(Of MyriadDatabaseCore6.Credentials.CredentialInfo))) Implements MyriadPlayoutCore6.ICredentialsSr.ReadStationCredentials
        DebugMode.EnterMethod("ReadStationCredentials")

        Try
            Dim r =
                    RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With r
                ' The date is refreshed before any check, so rejected calls still count as
                ' activity on the connection.
                .UpdateMessageReceivedDate()

                ' This is tested before the login check. Callers who are not signed in are also
                ' rejected here, and the rejection is logged as an operator action.
                If Not .CanRemoteAdminister Then
                    .AddToLog(Core.My.Resources.RESStringResources.RejectedReadingCredentialsRemoteAdministrationNotEnabledText, MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.OperatorAction)
                    Return New GaldeLio.Common6.ObjectResult(Of List(Of CredentialInfo)) With {
   .FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText
}

                End If

                ' A missing user, permission set or General section all mean "not logged in". The
                ' null-conditional chain stops the permission read below from throwing.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New GaldeLio.Common6.ObjectResult(Of List(Of CredentialInfo)) With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}

                Dim permitted = .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings

                If Not permitted Then
                    DebugMode.Append("Doesn't have CanEditDatabaseSettings permissions")
                    Return New GaldeLio.Common6.ObjectResult(Of List(Of CredentialInfo)) With {
   .FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.UserNotAuthorisedToReadCredentialsErrorText
}

                End If

                Dim result = Await .MyriadDatabase.CredentialsStorage.ReadStationCredentialsAsync(stationId, credentialType, includeSecrets)
                ' If(..., 0) logs a null result or a null list as count 0 instead of throwing.
                DebugMode.Append($"Result count {If(result?.Result?.Count, 0)}")

                Return result

            End With

        Catch ex As Exception
            ' Any exception, including one from the session lookup, becomes a failed result that
            ' carries the exception.
            DebugMode.ReportError(message:="couldn't find connection", ex:=ex)
            Return New GaldeLio.Common6.ObjectResult(Of List(Of CredentialInfo))(ex)

        Finally
            DebugMode.ExitMethod("ReadStationCredentials")

        End Try

    End Function

    ''' <summary>
    ''' A negative stationId stands for the connection's current station. A missing params object,
    ''' or a null read, is returned as a failed result, not as an exception.
    ''' </summary>
    Public Async Function ReadLogDisplayItemsForHoursWithParams(stationId As Integer, params As MyriadPlayoutCore6.Connections.RES.ILogSr.ReadLogDisplayItemsForHoursParams) As Task(Of GaldeLio.Common6.ObjectResult(Of List(Of MyriadDatabaseCore6.LogItem))) Implements MyriadPlayoutCore6.Connections.RES.ILogSr.ReadLogDisplayItemsForHoursWithParams
        DebugMode.EnterMethod("ReadLogDisplayItemsForHoursWithParams")

        Try
            Dim r = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            r.UpdateMessageReceivedDate()

            ' For example, -1 on a connection whose StationId is 5 reads station 5.
            If stationId < 0 Then stationId = r.StationId

            If params Is Nothing Then
                Return New GaldeLio.Common6.ObjectResult(Of List(Of MyriadDatabaseCore6.LogItem))(New Exception(MyriadPlayoutCore6.My.Resources.CommandResources.NoParametersSuppliedToReadlogdisplayitemsforhourswithparamsText))
            End If

            ' This sets the value on the caller's params object itself. The read below takes its
            ' station from the stationId argument.
            If params.StationId < 0 Then params.StationId = stationId

            Dim items = Await r.MyriadDatabase.GetSharedPlayoutLog(stationId, True).ReadDisplayItemsForHoursAsync(params.StartSequenceBase, params.EndSequenceBase, params.PopulateMissingSequences, params.Info, Nothing, True)

            ' Only a null list is treated as a failure. An empty list is returned as a success.
            If items Is Nothing Then
                Return New GaldeLio.Common6.ObjectResult(Of List(Of MyriadDatabaseCore6.LogItem))(New Exception(Core.My.Resources.RESStringResources.NoLogItemsFoundForSpecifiedParametersText))
            End If

            Return New GaldeLio.Common6.ObjectResult(Of List(Of MyriadDatabaseCore6.LogItem))(items)

        Catch ex As Exception
            DebugMode.ReportError(message:="couldn't find connection", ex:=ex)
            Return New GaldeLio.Common6.ObjectResult(Of List(Of MyriadDatabaseCore6.LogItem))(ex)

        Finally
            DebugMode.ExitMethod("ReadLogDisplayItemsForHoursWithParams")

        End Try

    End Function

    ''' <summary>
    ''' Adds an example task, then prepares it, then starts it, in that order. Each failure returns
    ''' Guid.Empty together with the failure message.
    ''' </summary>
    Public Async Function CreateTestTask() As Task(Of GaldeLio.Common6.GuidResult)
        Try
            Dim r = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            r.UpdateMessageReceivedDate()

            Dim newTask As New MyriadDatabaseCore6.MyriadTasks.ExampleMyriadTask
            ' With all three auto-remove flags off, the task stays in the task manager after it is
            ' cancelled, completes or fails.
            newTask.AutoRemoveOnCancelled = False
            newTask.AutoRemoveOnCompletion = False
            newTask.AutoRemoveOnFailed = False
            ' If MyriadUser is Nothing this line throws, and the Catch turns that into a failed
            ' GuidResult.
            newTask.CreatorLoginName = r.MyriadUser.LoginName
            newTask.CreatorContactReference = r.MyriadUser.Reference

            Dim result As GaldeLio.Common6.BooleanResult = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(newTask)
            If Not result.Result Then
                Return New GaldeLio.Common6.GuidResult(Guid.Empty, result.FailOrExceptionMessage())
            End If

            ' The delay is local time plus ten seconds, converted to UTC. For example, 12:00:00
            ' local in UTC+1 gives 11:00:10 UTC.
            Dim taskParams As New MyriadDatabaseCore6.MyriadTasks.ExampleMyriadTask.ExampleTasksParams With {
                .DelayUntilUtc = Now.AddSeconds(10).ToUniversalTime()
            }

            ' Preparation is given the same task manager that the task was added to.
            result = Await newTask.PrepareTaskAsync(taskParams, RemoteEditEngine.Current.TaskManager)
            If Not result.Result Then
                Return New GaldeLio.Common6.GuidResult(Guid.Empty, result.FailOrExceptionMessage())
            End If

            ' The run is not awaited, so the Guid is returned while the task is still waiting or
            ' running.
            Task.Run(Function() newTask.RunAsync())

            Return New GaldeLio.Common6.GuidResult(newTask.TaskGuid, "")

        Catch ex As Exception
            DebugMode.ReportError(message:=Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex:=ex)
            Return New GaldeLio.Common6.GuidResult(ex)

        Finally
            DebugMode.ExitMethod("CreateTestTask")

        End Try

    End Function

#End Region

End Class
