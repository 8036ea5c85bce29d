' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' task manager's list of the tasks the remote edit server (part 005) hands it. Tasks are kept in
' memory, added and removed with the manager's events; nothing runs them.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskManager

        Private ReadOnly _ActiveTasks As New List(Of MyriadTaskBase)

        ''' <summary>The tasks handed to the manager and not yet removed.</summary>
        Public ReadOnly Property ActiveTasks As List(Of MyriadTaskBase)
            Get
                SyncLock _ActiveTasks
                    Return _ActiveTasks.ToList
                End SyncLock
            End Get
        End Property

        ''' <summary>Keeps the task (once) and raises TaskAdded; Nothing is refused.</summary>
        Public Function AddNewTaskAsync(task As MyriadTaskBase) As Task(Of BooleanResult)
            If task Is Nothing Then Return Threading.Tasks.Task.FromResult(New BooleanResult(False))
            SyncLock _ActiveTasks
                If _ActiveTasks.Any(Function(t) t.TaskGuid = task.TaskGuid) Then Return Threading.Tasks.Task.FromResult(New BooleanResult(False))
                _ActiveTasks.Add(task)
            End SyncLock
            RaiseEvent TaskAdded(Me, New MyriadTaskEventArgs With {.Task = task})
            Return Threading.Tasks.Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Drops the task with this id and raises TasksRemoved; False when there was none.</summary>
        Public Function RemoveTaskAsync(taskGuid As Guid) As Task(Of BooleanResult)
            Dim removed As List(Of MyriadTaskBase)
            SyncLock _ActiveTasks
                removed = _ActiveTasks.Where(Function(t) t.TaskGuid = taskGuid).ToList
                _ActiveTasks.RemoveAll(Function(t) t.TaskGuid = taskGuid)
            End SyncLock
            If removed.Count = 0 Then Return Threading.Tasks.Task.FromResult(New BooleanResult(False))
            KeepFinalTaskStatuses(removed)
            RaiseEvent TasksRemoved(Me, New MyriadTaskEventArgs With {.Task = removed(0), .Tasks = removed})
            Return Threading.Tasks.Task.FromResult(New BooleanResult(True))
        End Function

    End Class

End Namespace
