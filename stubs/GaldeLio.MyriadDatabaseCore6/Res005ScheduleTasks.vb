' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' scheduling tasks that part 005's hub (ConnectionSr-Schedule.AutoScheduleLogByTask, .UnScheduleAndRemoveAdvertsByTask, .ScheduleAdvertsAndElements, Log .MixdownAndRefresh) and its engine's
' queue messages (RemoteEditEngine.QueueMessagesAndLogEvents) create, add to the task manager, prepare and start. A task works
' on the database whose task storage made it; the database's logs and schedule storage are those of
' every instance opened on the same database name, as SQL Server keeps one copy of a database. Started,
' a task runs in the background and ends Completed or Failed with its run's result. Auto-scheduling runs
' the auto-scheduler, unscheduling the unscheduler and advert removal the log's advert removal; no
' advert scheduler is here, so scheduling adverts fails to prepare saying so.
Imports System.Collections.Concurrent
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        Private Shared ReadOnly _NamedScheduleStorages As New ConcurrentDictionary(Of String, ScheduleStorage)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly _NamedSharedLogs As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of Integer, MyriadLog))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _OwnScheduleStorage As New ScheduleStorage With {.Database = Me}
        Private ReadOnly _OwnSharedLogs As New ConcurrentDictionary(Of Integer, MyriadLog)

        ''' <summary>The database's clocks, assignment sets and rules (an unnamed instance keeps its own).</summary>
        Public ReadOnly Property ScheduleStorage As ScheduleStorage
            Get
                Return NamedStore(_NamedScheduleStorages, _OwnScheduleStorage, Function() New ScheduleStorage With {.Database = Me})
            End Get
        End Property

        ''' <summary>The database's station logs by station (an unnamed instance keeps its own).</summary>
        Private ReadOnly Property SharedLogs As ConcurrentDictionary(Of Integer, MyriadLog)
            Get
                Return NamedStore(_NamedSharedLogs, _OwnSharedLogs, Function() New ConcurrentDictionary(Of Integer, MyriadLog))
            End Get
        End Property

        ''' <summary>The store kept under the database's name, shared by every instance opened on that name; an unnamed instance keeps its own.</summary>
        Private Function NamedStore(Of T)(named As ConcurrentDictionary(Of String, T), own As T, make As Func(Of T)) As T
            If String.IsNullOrEmpty(DatabaseName) Then Return own
            Return named.GetOrAdd(DatabaseName, Function(name) make())
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    ''' <summary>A scheduling task: prepared with its station and hours, started, it runs in the background and ends with its run's result.</summary>
    Public MustInherit Class SchedulingMyriadTaskBase
        Inherits MyriadTaskBase

        Public Property PlayoutLogItemChangedEventDelegate As Func(Of ILog, ILog.LogItemChangedEventArgs, Task)
        Public Property PlayoutLogHoursChangedEventDelegate As Func(Of ILog, ILog.LogHoursChangedEventArgs, Task)
        Public Property PlayoutLogHourStartTimesUpdatedDelegate As Func(Of ILog, MyriadLog.HourStartTimesUpdatedEventArgs, Task)

        ''' <summary>The database the task works on: the one whose task storage made it.</summary>
        Public Property MyriadDatabase As MyriadDatabase
        ''' <summary>The station whose log the task changes.</summary>
        Public Property StationId As Integer = -1

        Public Function PrepareTaskAsync(params As Object, manager As MyriadTaskManager) As Task(Of BooleanResult)
            Dim failure = Prepare(params)
            If failure Is Nothing AndAlso MyriadDatabase Is Nothing Then failure = "The task has no database to work on"
            If failure IsNot Nothing Then Return Task.FromResult(New BooleanResult(False, failure))
            AttachToManager(manager)
            Return Task.FromResult(New BooleanResult(True))
        End Function

        ''' <summary>Keeps what the run needs; answers why the params cannot be used, or Nothing.</summary>
        Protected MustOverride Function Prepare(params As Object) As String

        ''' <summary>Does the task's work; True when it succeeded.</summary>
        Protected MustOverride Function RunAsync() As Task(Of BooleanResult)

        ''' <summary>Starts the prepared task in the background (its end and result are its status); True once started.</summary>
        Public Function StartTask() As BooleanResult
            If Status <> TaskStatusEnum.Pending Then Return New BooleanResult(False, "The task has already been started")
            Status = TaskStatusEnum.Running
            Task.Run(Async Function()
                         Dim result As BooleanResult
                         Try
                             result = Await RunAsync()
                         Catch ex As Exception
                             result = New BooleanResult(ex)
                         End Try
                         If Status = TaskStatusEnum.Running Then Await EndAsync(If(result.Result, TaskStatusEnum.Completed, TaskStatusEnum.Failed), result)
                     End Function)
            Return New BooleanResult(True)
        End Function

        ''' <summary>Tells the edit engine that the hours of the station's log changed.</summary>
        Protected Async Function ReportHoursChangedAsync(log As MyriadLog) As Task
            If PlayoutLogHoursChangedEventDelegate IsNot Nothing Then Await PlayoutLogHoursChangedEventDelegate(log, New ILog.LogHoursChangedEventArgs)
        End Function

    End Class

    ''' <summary>Fills the range's empty hours from their assigned clocks (the auto-scheduler).</summary>
    Public Class AutoScheduleMyriadTask
        Inherits SchedulingMyriadTaskBase

        Public Class AutoScheduleTaskParams
            Public Property StationId As Integer
            Public Property ASParams As AutoSchedule.AutoScheduleParams
        End Class

        Private _Params As AutoSchedule.AutoScheduleParams

        Protected Overrides Function Prepare(params As Object) As String
            Dim taskParams = TryCast(params, AutoScheduleTaskParams)
            If taskParams?.ASParams Is Nothing Then Return "No scheduling parameters were supplied"
            _Params = taskParams.ASParams
            StationId = taskParams.StationId
            Return Nothing
        End Function

        Protected Overrides Async Function RunAsync() As Task(Of BooleanResult)
            Dim result = Await New AutoSchedule(MyriadDatabase, StationId, Nothing).AutoScheduleAsync(_Params, Nothing)
            Await ReportHoursChangedAsync(MyriadDatabase.GetSharedPlayoutLog(StationId, True))
            Return New BooleanResult(result.SchedulingResult, result.Message)
        End Function
    End Class

    ''' <summary>Takes the range's hours out of the station's log (the unscheduler).</summary>
    Public Class UnScheduleMyriadTask
        Inherits SchedulingMyriadTaskBase

        Public Class UnScheduleTaskParams
            Public Property StationId As Integer
            Public Property USParams As Scheduling.UnScheduleParams
        End Class

        Private _Params As Scheduling.UnScheduleParams

        Protected Overrides Function Prepare(params As Object) As String
            Dim taskParams = TryCast(params, UnScheduleTaskParams)
            If taskParams?.USParams Is Nothing Then Return "No unscheduling parameters were supplied"
            _Params = taskParams.USParams
            StationId = taskParams.StationId
            Return Nothing
        End Function

        Protected Overrides Async Function RunAsync() As Task(Of BooleanResult)
            Dim result = Await New Scheduling.UnScheduler(MyriadDatabase, StationId, MyriadDatabase.CurrentUser).UnScheduleAsync(_Params)
            Await ReportHoursChangedAsync(MyriadDatabase.GetSharedPlayoutLog(StationId, True))
            Return New BooleanResult(result.UnSchedulingResult, result.FailureReason)
        End Function
    End Class

    ''' <summary>Takes the adverts out of the range's hours of the station's log.</summary>
    Public Class RemoveAdvertsFromLogMyriadTask
        Inherits SchedulingMyriadTaskBase

        Public Class UnScheduleTaskParams
            Public Property RemoveParams As Schedule.ScheduleRangeParams
            Public Property StationId As Integer
        End Class

        Private _Params As Schedule.ScheduleRangeParams

        Protected Overrides Function Prepare(params As Object) As String
            Dim taskParams = TryCast(params, UnScheduleTaskParams)
            If taskParams?.RemoveParams Is Nothing Then Return "No advert removal parameters were supplied"
            _Params = taskParams.RemoveParams
            StationId = taskParams.StationId
            Return Nothing
        End Function

        Protected Overrides Async Function RunAsync() As Task(Of BooleanResult)
            _Params.ResolveDateRange()
            Dim log = MyriadDatabase.GetSharedPlayoutLog(StationId, True)
            Dim result = Await log.RemoveAdvertsAsync(New MyriadLog.RemoveAdvertsParams(_Params.FirstHourUtc, _Params.LastHourUtc, True, MyriadDatabase.CurrentUser, ScheduleReasonEnum.User), Nothing, True)
            Await ReportHoursChangedAsync(log)
            Return New BooleanResult(result.Success, result.ToString())
        End Function
    End Class

    ''' <summary>Schedules the adverts booked for a range of hours: no advert scheduler is here, so preparing one fails saying so.</summary>
    Public Class ScheduleAdvertsMyriadTask
        Inherits ResLogUnreachableTaskBase

        Public Class ScheduleAdvertsTaskParams
            Public Property Params As Schedule.ScheduleAdvertsByTaskParams
            Public Property StationId As Integer
        End Class

        Protected Overrides ReadOnly Property Unreachable As String
            Get
                Return "No advert scheduler is here"
            End Get
        End Property
    End Class

    ''' <summary>A task whose work needs a program or service that is not here; preparing it fails saying which.</summary>
    Public MustInherit Class ResLogUnreachableTaskBase
        Inherits SchedulingMyriadTaskBase

        Protected MustOverride ReadOnly Property Unreachable As String

        Protected Overrides Function Prepare(params As Object) As String
            Return Unreachable
        End Function

        Protected Overrides Function RunAsync() As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, Unreachable))
        End Function
    End Class

    Partial Public Class MyriadTaskManager

        ''' <summary>The ids of the unfinished scheduling tasks the manager holds for the station.</summary>
        Public Function GetExistingSchedulingTasks(stationId As Integer) As List(Of Guid)
            Return ActiveTasks.OfType(Of SchedulingMyriadTaskBase).
                Where(Function(t) t.StationId = stationId AndAlso (t.Status = MyriadTaskBase.TaskStatusEnum.Pending OrElse t.Status = MyriadTaskBase.TaskStatusEnum.Running)).
                Select(Function(t) t.TaskGuid).ToList
        End Function

    End Class

    Partial Public Class MyriadTaskStorage

        ''' <summary>The database the storage belongs to (its tasks work on it).</summary>
        Public Property MyriadDatabase As MyriadDatabase

        ''' <summary>Makes a new task of the type (the stored task list is in memory); a scheduling or media task works on the storage's database.</summary>
        Public Function CreateNewMyriadTaskAsync(sessionId As String, taskType As Type) As Task(Of MyriadTaskBase)
            Dim task = TryCast(Activator.CreateInstance(taskType), MyriadTaskBase)
            Dim schedulingTask = TryCast(task, SchedulingMyriadTaskBase)
            If schedulingTask IsNot Nothing Then schedulingTask.MyriadDatabase = MyriadDatabase
            Dim mediaTask = TryCast(task, MediaMyriadTaskBase)
            If mediaTask IsNot Nothing Then mediaTask.DatabaseName = If(MyriadDatabase?.DatabaseName, "")
            Return System.Threading.Tasks.Task.FromResult(task)
        End Function

    End Class

End Namespace
