Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks

Partial Public Class ConnectionSr
	Inherits Microsoft.AspNet.SignalR.Hub(Of GaldeLio.MyriadRemote6.Core.ICallbackSr)
	Implements ITasksSr


	''' <summary>
	''' SignalR hub methods let a remote client create a test task, cancel, remove or fetch tasks
	''' held by the shared task manager on RemoteEditEngine.Current. Cancel, remove and fetch first
	''' look up the caller's connection by SignalR connection id and refresh its activity date. They
	''' then require a login before delegating to the manager. Any exception they raise is reported
	''' and returned as a failed result. The test-task method skips that check and needs a fixed
	''' order: add to the manager, prepare with parameters, then run.
	''' </summary>
	Public Async Function CreateAutoRemovingTestTask() As Task(Of GuidResult) Implements ITasksSr.CreateAutoRemovingTestTask
		' Every auto-remove flag is set, so the task leaves the manager whether it is cancelled,
		' completes or fails.
		Dim testTask As New ExampleMyriadTask With {.AutoRemoveOnCancelled = True, .AutoRemoveOnCompletion = True, .AutoRemoveOnFailed = True, .CreatorLoginName = "exampleuser", .CreatorContactReference = 99}
		Dim taskManager = RemoteEditEngine.Current.TaskManager

		Dim res = Await taskManager.AddNewTaskAsync(testTask)
		If Not res.Result Then Return New GuidResult(Guid.Empty, res.FailOrExceptionMessage)
		' The delay is ten seconds after local now, converted to UTC; called at 12:00:00 local, it
		' waits until the UTC form of 12:00:10.
		Dim params As New ExampleMyriadTask.ExampleTasksParams With {.DelayUntilUtc = Now.AddSeconds(10).ToUniversalTime}
		res = Await testTask.PrepareTaskAsync(params, RemoteEditEngine.Current.TaskManager)
		If Not res.Result Then Return New GuidResult(Guid.Empty, res.FailOrExceptionMessage)
		' The run starts on the thread pool without being awaited, so the client gets the GUID at
		' once while the task waits out its delay.
		Task.Run(Function() testTask.RunAsync())
		Return New GuidResult(testTask.TaskGuid, "")
	End Function


	Public Async Function CancelTask(taskGuid As Guid) As Task(Of BooleanResult) Implements ITasksSr.CancelTask
		Try
			' Any exception from this lookup or later is caught below and reported with the
			' missing-connection message.
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			' Login needs both a directory database and user directory permissions; the
			' null-conditional makes a missing MyriadUser count as not logged in.
			If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
				Debug.Append("Not logged in")
				Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
			End If

			Dim task = RemoteEditEngine.Current.TaskManager.GetTaskByGuid(taskGuid)
			If task Is Nothing Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.TaskNotFoundErrrorText)
			End If

			If Not task.CanBeCancelled Then
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.TaskCannotBeCancelledErrorText)
			End If

			Return Await task.CancelTaskAsync()
		Catch ex As Exception
			Debug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New BooleanResult(ex)
		End Try
	End Function

	Public Async Function RemoveTask(taskGuid As Guid) As Task(Of BooleanResult) Implements ITasksSr.RemoveTask
		Try
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
				Debug.Append("Not logged in")
				Return New BooleanResult(False, My.Resources.GeneralResources.NotLoggedInText)
			End If

			' There is no existence check here, so an unknown GUID yields whatever RemoveTaskAsync
			' returns.
			Return Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(taskGuid)
		Catch ex As Exception
			Debug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New BooleanResult(ex)
		End Try
	End Function

	Public Async Function GetTaskByGuid(taskGuid As Guid) As Task(Of ObjectResult(Of MyriadTaskBase)) Implements ITasksSr.GetTaskByGuid
		' Awaiting a completed task satisfies the Async signature while the lookup itself runs
		' synchronously.
		Await Task.CompletedTask
		Try
			Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()

			If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
				Debug.Append("Not logged in")
				Return New ObjectResult(Of MyriadTaskBase)(Nothing, My.Resources.GeneralResources.NotLoggedInText)
			End If

			Dim task = RemoteEditEngine.Current.TaskManager.GetTaskByGuid(taskGuid)
			If task Is Nothing Then
				Return New ObjectResult(Of MyriadTaskBase)(Nothing, My.Resources.PlayoutStringResources.TaskNotFoundErrrorText)
			End If

			Return New ObjectResult(Of MyriadTaskBase)(task)
		Catch ex As Exception
			Debug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New ObjectResult(Of MyriadTaskBase)(ex)
		End Try
	End Function

End Class
