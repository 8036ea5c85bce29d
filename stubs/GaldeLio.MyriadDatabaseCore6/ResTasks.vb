' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' task classes the remote edit server (part 005) watches -- a task's base (status, progress,
' creator), the callback base a server overrides to pass progress on, and the task manager's
' added/removed events. No task work runs here; the manager raises its events as tasks are added.
Imports System.ComponentModel
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskBase

        Public Enum TaskStatusEnum
            Pending
            Running
            Suspended
            Cancelled
            Failed
            Completed
        End Enum

        Public Property TaskGuid As Guid = Guid.NewGuid
        Public Property CallbackId As Integer
        Public Property CreatorLoginName As String = ""
        Public Property Title As String = ""
        Public Property Summary As String = ""
        Public Property Status As TaskStatusEnum
        Public Property Progress As ProgressClass
        Public Property TaskResult As Object

    End Class

    ''' <summary>Receives a task's changes; a server overrides what it passes on.</summary>
    Partial Public MustInherit Class MyriadTaskCallbackBase
        Public Property CallbackId As Integer
        Public Overridable Sub HandleStatusChange(sender As MyriadTaskBase, status As MyriadTaskBase.TaskStatusEnum)
        End Sub
        Public Overridable Sub HandleCurrentActionCaptionChangedEvent(sender As MyriadTaskBase, progressClass As ProgressClass, s As String)
        End Sub
        Public Overridable Sub HandleActionAdded(sender As MyriadTaskBase, progressClass As ProgressClass, action As ProgressItem)
        End Sub
        Public Overridable Sub HandleProgressActionItemPropertyChanged(sender As MyriadTaskBase, progressClass As Object, action As ProgressItem, e As PropertyChangedEventArgs)
        End Sub
    End Class

    Partial Public Class MyriadTaskEventArgs
        Inherits EventArgs
        Public Property Task As MyriadTaskBase
        Public Property Tasks As New List(Of MyriadTaskBase)
    End Class

    Partial Public Class MyriadTaskManager
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event TaskAdded(sender As Object, e As MyriadTaskEventArgs)
        Public Event TasksRemoved(sender As Object, e As MyriadTaskEventArgs)

    End Class

End Namespace
