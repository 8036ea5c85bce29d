' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): the task manager's tasks by creator and the final status it keeps of each task it
' removes, which part 005's tasks pieces read, a task's cancelling and auto-removal, the
' example task the hub starts as a test (it waits until a time, then completes), and stored tasks
' read by id.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskBase

        Private _Manager As MyriadTaskManager
        Private ReadOnly _Cancellation As New Threading.CancellationTokenSource

        Public Property CreatorContactReference As Integer
        Public Property AutoRemoveOnCancelled As Boolean
        Public Property AutoRemoveOnCompletion As Boolean
        Public Property AutoRemoveOnFailed As Boolean

        ''' <summary>A task that has not ended yet can be cancelled.</summary>
        Public Overridable ReadOnly Property CanBeCancelled As Boolean
            Get
                Return Status = TaskStatusEnum.Pending OrElse Status = TaskStatusEnum.Running OrElse Status = TaskStatusEnum.Suspended
            End Get
        End Property

        Protected ReadOnly Property CancellationToken As Threading.CancellationToken
            Get
                Return _Cancellation.Token
            End Get
        End Property

        ''' <summary>Hands the task to its manager, which removes it when it ends if it asks to be.</summary>
        Protected Sub AttachToManager(manager As MyriadTaskManager)
            _Manager = manager
        End Sub

        Public Async Function CancelTaskAsync() As Task(Of BooleanResult)
            If Not CanBeCancelled Then Return New BooleanResult(False, "The task has already ended.")
            _Cancellation.Cancel()
            Await EndAsync(TaskStatusEnum.Cancelled, Nothing)
            Return New BooleanResult(True)
        End Function

        ''' <summary>Sets the task's final status and result and, if it asks to be, removes it from its manager.</summary>
        Protected Async Function EndAsync(status As TaskStatusEnum, result As Object) As Task
            Me.Status = status
            TaskResult = result
            Dim autoRemove = (status = TaskStatusEnum.Cancelled AndAlso AutoRemoveOnCancelled) OrElse (status = TaskStatusEnum.Completed AndAlso AutoRemoveOnCompletion) OrElse
                             (status = TaskStatusEnum.Failed AndAlso AutoRemoveOnFailed)
            If autoRemove AndAlso _Manager IsNot Nothing Then Await _Manager.RemoveTaskAsync(TaskGuid)
        End Function

    End Class

    ''' <summary>A task that waits until a time and then completes: a test that tasks run, report and end.</summary>
    Public Class ExampleMyriadTask
        Inherits MyriadTaskBase

        Public Class ExampleTasksParams
            Public Property DelayUntilUtc As Date
        End Class

        Private _Params As ExampleTasksParams

        Public Function PrepareTaskAsync(params As ExampleTasksParams, manager As MyriadTaskManager) As Task(Of BooleanResult)
            If params Is Nothing Then Return Task.FromResult(New BooleanResult(False, "No task parameters were supplied."))
            _Params = params
            AttachToManager(manager)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Runs until the time given, then completes (or stops when cancelled).</summary>
        Public Async Function RunAsync() As Task
            If _Params Is Nothing OrElse Status <> TaskStatusEnum.Pending Then Exit Function
            Status = TaskStatusEnum.Running
            Dim wait = _Params.DelayUntilUtc - Date.UtcNow
            Try
                If wait > TimeSpan.Zero Then Await Task.Delay(wait, CancellationToken)
            Catch ex As TaskCanceledException
                Exit Function
            End Try
            If Status = TaskStatusEnum.Running Then Await EndAsync(TaskStatusEnum.Completed, Nothing)
        End Function

    End Class

    Partial Public Class MyriadTaskManager

        Public Function GetTasksByContactReference(contactReference As Integer) As List(Of MyriadTaskBase)
            Return ActiveTasks.Where(Function(t) t.CreatorContactReference = contactReference).ToList()
        End Function

        ''' <summary>Remembers the removed tasks' final statuses.</summary>
        Private Sub KeepFinalTaskStatuses(removed As IEnumerable(Of MyriadTaskBase))
            SyncLock _FinalStatuses
                For Each t In removed
                    _FinalStatuses(t.TaskGuid) = New MyriadTaskStatus With {.TaskGuid = t.TaskGuid, .Progress = t.Progress, .Status = t.Status, .TaskResult = t.TaskResult}
                Next
            End SyncLock
        End Sub

    End Class

    Partial Public Class MyriadTaskStorage

        Public Function ReadMyriadTaskAsync(taskGuid As Guid) As Task(Of ObjectResult(Of MyriadTaskInfo))
            SyncLock _Tasks
                Dim found = _Tasks.Values.FirstOrDefault(Function(t) t.Guid = taskGuid)
                If found IsNot Nothing Then Return Task.FromResult(New ObjectResult(Of MyriadTaskInfo)(CloneObject.CloneEx(found)))
            End SyncLock
            Return Task.FromResult(New ObjectResult(Of MyriadTaskInfo)(CType(Nothing, MyriadTaskInfo), $"No task has id {taskGuid}"))
        End Function

    End Class

End Namespace
