' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (Myriad database client, not served
' by any registry): the scheduled Myriad tasks that part 008 (the management service) runs and
' lists, the housekeeping timer and the directory check it makes at start. No SQL Server runs here:
' tasks written to a database are kept in memory under its name and read back, what nothing wrote
' reads as empty, and a task manager lists and triggers the tasks its database holds.
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    Partial Public Class MyriadTaskInfo

        Public Property Guid As Guid = Guid.NewGuid()
        Public Property Title As String = ""
        Public Property TaskType As String = ""
        Public Property IsEnabled As Boolean = True
        Public Property SchedulePattern As String = ""
        Public Property SchedulePatternDescription As String = ""
        Public Property ParamsString As String
        Public Property CompletedDateTimeUtc As Date?

    End Class

    ''' <summary>The tasks of one Myriad database, kept in memory by reference.</summary>
    Partial Public Class MyriadTaskStorage

        Public Class ReadAllTaskParams

            ''' <summary>True to read only enabled tasks.</summary>
            Public Property EnabledOnly As Boolean

        End Class

        Private ReadOnly _Tasks As New SortedDictionary(Of Integer, MyriadTaskInfo)

        ''' <summary>Stores the task; a task without a reference (0) gets the next free one. The result is the task's reference.</summary>
        Public Function WriteMyriadTaskAsync(taskInfo As MyriadTaskInfo) As Task(Of IntegerResult)
            If taskInfo Is Nothing Then Return Task.FromResult(New IntegerResult(New ArgumentNullException(NameOf(taskInfo))))
            SyncLock _Tasks
                If taskInfo.Reference <= 0 Then taskInfo.Reference = If(_Tasks.Count = 0, 1, _Tasks.Keys.Max() + 1)
                _Tasks(taskInfo.Reference) = CloneObject.CloneEx(taskInfo)
            End SyncLock
            Return Task.FromResult(New IntegerResult(taskInfo.Reference))
        End Function

        Public Function ReadMyriadTaskAsync(reference As Integer) As Task(Of ObjectResult(Of MyriadTaskInfo))
            SyncLock _Tasks
                Dim found As MyriadTaskInfo = Nothing
                If _Tasks.TryGetValue(reference, found) Then Return Task.FromResult(New ObjectResult(Of MyriadTaskInfo)(CloneObject.CloneEx(found)))
            End SyncLock
            Return Task.FromResult(New ObjectResult(Of MyriadTaskInfo)(CType(Nothing, MyriadTaskInfo), $"No task has reference {reference}"))
        End Function

        Public Function ReadAllMyriadTasksAsync(params As ReadAllTaskParams) As Task(Of ObjectResult(Of List(Of MyriadTaskInfo)))
            Dim result As List(Of MyriadTaskInfo)
            SyncLock _Tasks
                result = _Tasks.Values.Where(Function(t) Not (params?.EnabledOnly).GetValueOrDefault() OrElse t.IsEnabled).Select(Function(t) CloneObject.CloneEx(t)).ToList()
            End SyncLock
            Return Task.FromResult(New ObjectResult(Of List(Of MyriadTaskInfo))(result))
        End Function

        Public Function DeleteMyriadTaskAsync(reference As Integer) As Task(Of BooleanResult)
            SyncLock _Tasks
                Return Task.FromResult(New BooleanResult(_Tasks.Remove(reference)))
            End SyncLock
        End Function

    End Class

    ''' <summary>
    ''' Runs a database's scheduled tasks. Started, it holds the tasks its database lists; a task
    ''' triggered by reference is queued as run now. The task work itself (database jobs on the SQL
    ''' server) has no host here, so a triggered task is recorded, not carried out.
    ''' </summary>
    Partial Public Class MyriadTaskManager

        Private ReadOnly _AppLog As AppLog
        Private _Database As MyriadDatabase

        Public ReadOnly Property IsStarted As Boolean
        Public ReadOnly Property ScheduledMyriadTasks As New List(Of MyriadTaskInfo)
        ''' <summary>The references of the tasks triggered so far, in order.</summary>
        Public ReadOnly Property TriggeredTaskReferences As New List(Of Integer)

        Public Sub New(appLog As AppLog)
            _AppLog = appLog
        End Sub

        Public Async Function StartupTaskSchedulerAsync(database As MyriadDatabase, directoryDatabase As Directory6.DirectoryDatabase, Optional silentMode As Boolean = True) As Task(Of BooleanResult)
            If database Is Nothing Then Return New BooleanResult(False) With {.FailMessage = "No Myriad database is open."}
            _Database = database
            Dim readResult = Await database.MyriadTasksStorage.ReadAllMyriadTasksAsync(New MyriadTaskStorage.ReadAllTaskParams With {.EnabledOnly = True}).ConfigureAwait(False)
            If readResult Is Nothing OrElse readResult.FailOrExceptionMessage() > "" Then
                Return New BooleanResult(False) With {.FailMessage = readResult?.FailOrExceptionMessage()}
            End If
            SyncLock ScheduledMyriadTasks
                ScheduledMyriadTasks.Clear()
                ScheduledMyriadTasks.AddRange(readResult.Result)
            End SyncLock
            _IsStarted = True
            _AppLog?.Add(AppLogItemStruct.SourceTypeEnum.Unknown, "", $"Task scheduler started with {readResult.Result.Count} task(s)")
            Return BooleanResult.TrueResult
        End Function

        Public Function TriggerMyriadTaskAsync(taskReference As Integer) As Task(Of BooleanResult)
            If Not IsStarted Then Return Task.FromResult(New BooleanResult(False) With {.FailMessage = "The task scheduler is not running."})
            Dim found As MyriadTaskInfo
            SyncLock ScheduledMyriadTasks
                found = ScheduledMyriadTasks.FirstOrDefault(Function(t) t.Reference = taskReference)
            End SyncLock
            If found Is Nothing Then Return Task.FromResult(New BooleanResult(False) With {.FailMessage = $"No scheduled task has reference {taskReference}."})
            SyncLock TriggeredTaskReferences
                TriggeredTaskReferences.Add(taskReference)
            End SyncLock
            _AppLog?.Add(AppLogItemStruct.SourceTypeEnum.Unknown, "", $"Task {taskReference} ""{found.Title}"" triggered")
            Return Task.FromResult(BooleanResult.TrueResult)
        End Function

        Public Function ShutdownTaskSchedulerAsync() As Task(Of VoidResult)
            _IsStarted = False
            Return Task.FromResult(New VoidResult)
        End Function

        Public Sub Shutdown()
            _IsStarted = False
            SyncLock ScheduledMyriadTasks
                ScheduledMyriadTasks.Clear()
            End SyncLock
            _Database = Nothing
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        Private Shared ReadOnly _TaskStores As New Dictionary(Of String, MyriadTaskStorage)(StringComparer.OrdinalIgnoreCase)
        Private _MyriadTasksStorage As MyriadTaskStorage
        Private _HousekeepingTimer As Timer

        ''' <summary>The tasks of this database: one store per database name, shared by every client that opens it in this process.</summary>
        Public ReadOnly Property MyriadTasksStorage As MyriadTaskStorage
            Get
                If _MyriadTasksStorage Is Nothing Then
                    Dim key As String = If(DatabaseName, "")
                    SyncLock _TaskStores
                        If Not _TaskStores.TryGetValue(key, _MyriadTasksStorage) Then
                            _MyriadTasksStorage = New MyriadTaskStorage
                            _TaskStores(key) = _MyriadTasksStorage
                        End If
                    End SyncLock
                End If
                Return _MyriadTasksStorage
            End Get
        End Property

        Public ReadOnly Property IsHousekeepingTimerRunning As Boolean
            Get
                Return _HousekeepingTimer IsNot Nothing
            End Get
        End Property

        ''' <summary>Starts the periodic housekeeping (hourly). Its database jobs have no SQL host here, so each tick does nothing more.</summary>
        Public Sub StartHousekeepingTimer(Optional startNow As Boolean = False)
            StopHouseKeepingTimer()
            _HousekeepingTimer = New Timer(Sub(state)
                                           End Sub, Nothing, If(startNow, TimeSpan.Zero, TimeSpan.FromHours(1)), TimeSpan.FromHours(1))
        End Sub

        Public Sub StopHouseKeepingTimer()
            _HousekeepingTimer?.Dispose()
            _HousekeepingTimer = Nothing
        End Sub

    End Class

    Partial Public Class DbCoreShared

        Public Shared Property DebugConfig As DebugConfig

        ''' <summary>Makes this library log with the program's debug set-up.</summary>
        Public Shared Sub SetDebugMode(config As DebugConfig)
            DebugConfig = config
        End Sub

        ''' <summary>Checks that the directory knows this program and its security areas. The directory stand-in keeps no areas to check, so an open directory passes.</summary>
        Public Shared Function CheckDirectoryAppSecurityAreas(directoryDatabase As Directory6.DirectoryDatabase, Optional silentMode As Boolean = True) As Task(Of ExitCodesEnum)
            If directoryDatabase Is Nothing OrElse Not directoryDatabase.IsOpen Then Return Task.FromResult(ExitCodesEnum.DirectoryDatabaseNotOpened)
            Return Task.FromResult(ExitCodesEnum.Success)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.AzureMethods

    Partial Public Class AzureStorage

        ''' <summary>Whether the cloud storage is connected. Azure cannot be reached from here, so it never is.</summary>
        Public Shared ReadOnly Property IsConnected As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The name this machine registers its location under.</summary>
        Public Shared Function GetEffectiveMachineName() As String
            Return Environment.MachineName
        End Function

        ''' <summary>The location name set for this kind of software in the cloud settings; none is set here, so "".</summary>
        Public Shared Function GetDefaultLocationName(softwareKind As String) As String
            Return ""
        End Function

    End Class

End Namespace
