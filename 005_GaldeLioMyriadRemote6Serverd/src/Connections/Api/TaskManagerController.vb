' Web API endpoints over the remote edit engine's task manager: list all tasks, fetch one by GUID,
' report one task's progress and status, and reload task definitions from the database. The read
' endpoints use null-conditional access, so a missing engine or task manager yields Nothing rather
' than an exception. GetTaskStatus checks the live task list first. It falls back to the manager's
' memory cache of final statuses, so a GUID the list no longer holds can still report its last
' status.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports System.Net.Http
Imports System.Web.Http

Namespace Connections.Api
    Public Class TaskManagerController
        Inherits ApiController

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        <HttpActionResponseEnumAsString>
        Public Function GetTasks() As List(Of MyriadTaskBase)
            ' Returns Nothing when the engine or its task manager is not available.
            Return RemoteEditEngine.Current?.TaskManager?.GetAllTasks
        End Function


        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        <HttpActionResponseEnumAsString>
        Public Function GetTaskByGuid(taskGuid As Guid) As MyriadTaskBase
            Return RemoteEditEngine.Current?.TaskManager?.GetTaskByGuid(taskGuid)
        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False, AllowAccessViaUserToken:=True)>
        <HttpActionResponseEnumAsString>
        Public Function GetTaskStatus(taskGuid As Guid) As ObjectResult(Of MyriadTaskStatus)

            Dim taskResult = RemoteEditEngine.Current?.TaskManager?.GetTaskByGuid(taskGuid)

            If taskResult Is Nothing Then
                ' The memory cache is consulted only when the live lookup misses. If both miss,
                ' the result carries a Nothing value plus the not-found message.
                Dim cachedResult = RemoteEditEngine.Current?.TaskManager?.GetFinalTaskStatusFromMemoryCache(taskGuid)
                If cachedResult IsNot Nothing Then
                    Return New ObjectResult(Of MyriadTaskStatus)(cachedResult)
                Else
                    Return New ObjectResult(Of MyriadTaskStatus)(Nothing, My.Resources.DatabaseResources.TaskNotFoundText)
                End If
            Else
                ' For a live task, only its progress, status and result are copied into a fresh
                ' status object, not the task itself.
                Return New ObjectResult(Of MyriadTaskStatus)(New MyriadTaskStatus With {
                                                             .Progress = taskResult.Progress,
                                                             .Status = taskResult.Status,
                                                             .TaskResult = taskResult.TaskResult
                                                             })
            End If

        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
        <HttpActionResponseEnumAsString>
        Public Async Function ReloadMyriadTasks() As Task(Of BooleanResult)

            Dim result = Await RemoteEditEngine.Current.TaskManager.LoadMyriadTasksFromDatabaseAsync(False)

            ' The reload is logged after the await whatever the loaded result reports, and that
            ' result is passed back unchanged.
            RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Http, "Reloaded Myriad Tasks")

            Return result

        End Function

    End Class
End Namespace
