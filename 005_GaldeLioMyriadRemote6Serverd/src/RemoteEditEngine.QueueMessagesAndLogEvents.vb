' Turns incoming queue messages into scheduling work and forwards local playout log changes to
' other listeners. Auto-schedule and unschedule requests are checked, postponed while another
' scheduling task is running, and otherwise become tasks. Each task is added to TaskManager,
' prepared with the message parameters, given log-change delegates and started, and it is removed
' again if preparing or starting fails. The two handlers at the end send each change as a topic
' message keyed by the log's station, skipping changes that came in as messages themselves.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods.AzureMessageQueueClient
Imports GaldeLio.MyriadDatabaseCore6.Messaging


Imports GaldeLio.MyriadRemote6.Core
Partial Public Class RemoteEditEngine
    Implements INotifyPropertyChanged
#Region "Fields"

#End Region

#Region "Methods"

    ''' <summary>
    ''' The message type is found by TryCast: auto-schedule first, otherwise unschedule. The
    ''' shutdown check further down runs whatever the earlier branches did.
    ''' </summary>
    Private Async Sub AzureMessagingProvider_NewQueueMessage(sender As AzureMessagingProvider, e As NewQueueMessageEventArgs) Handles AzureMessagingProvider.NewQueueMessage
        Dim autoScheduleMessage = TryCast(e.Message, Messaging.AutoScheduleMessage)
        If autoScheduleMessage IsNot Nothing Then
            ' A request without auto-schedule parameters is only reported in yellow and dropped;
            ' MarkMessageForRetry stays unset, so it is not postponed.
            If autoScheduleMessage?.Params?.ASParams Is Nothing Then
                Console.ForegroundColor = ConsoleColor.Yellow
                Console.WriteLine(MyriadDatabaseCore6.My.Resources.SchedulingResources.ReceivedInvalidAutoschedulerequestText)
                Console.ResetColor()
                Return
            Else
                ' The date range is resolved before FirstHourUtc and LastHourUtc are read for the
                ' console line.
                autoScheduleMessage.Params.ASParams.ResolveDateRange()
                Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReceivedAutoschedulerequestForStation0ToScheduleFrom1To2Text, autoScheduleMessage.Params.StationId, CType(autoScheduleMessage.Params.ASParams, AutoSchedule.AutoScheduleParams).FirstHourUtc, CType(autoScheduleMessage.Params.ASParams, AutoSchedule.AutoScheduleParams).LastHourUtc)
            End If

            ' Tasks are looked up for AzureMethods.AzureStorage.StationId, not for the StationId
            ' carried in the message.
            Dim taskGuids = Me.TaskManager.GetExistingSchedulingTasks(AzureMethods.AzureStorage.StationId)

            If taskGuids.Any Then
                'wenn bereits Scheduling-Tasks laufen, raus und Message für später aufheben
                Console.WriteLine(MyriadDatabaseCore6.My.Resources.SchedulingResources.SchedulingTasksAlreadyRunningPostponingText, taskGuids.Count)
                ' Instead of running beside an existing scheduling task, the message is handed
                ' back for a later attempt. For example, with two running tasks the console shows
                ' 2 and the handler returns here.
                e.MarkMessageForRetry = NewQueueMessageEventArgs.RetryNeededEnum.ShouldRemoveAndUseInsteadQueueMessage
                Return
            End If

            ' The task's origin is given as "Queue:" followed by the queue string, so it can be
            ' traced to the queue it came from.
            Dim autoScheduleMyriadTask = Await CreateMyriadTaskAsync(Of MyriadTasks.AutoScheduleMyriadTask)(_InternalMyriadDatabase.FileLocations, _InternalMyriadDatabase.DatabaseName, Nothing, "Queue:" & e.Queue.GetQueueString(), 0, True)
            ' Preparation happens only after TaskManager has accepted the task; if adding fails,
            ' nothing more is done and no retry is requested.
            If (Await TaskManager.AddNewTaskAsync(autoScheduleMyriadTask)).Result Then
                ' A task that fails to prepare is removed again so it does not stay registered
                ' with TaskManager.
                If Not (Await autoScheduleMyriadTask.PrepareTaskAsync(autoScheduleMessage.Params, Me.TaskManager)).Result Then Await TaskManager.RemoveTaskAsync(autoScheduleMyriadTask.TaskGuid) : Return

                With autoScheduleMyriadTask
                    ' The delegates are set before StartTask, so log item, hour and start-time
                    ' changes made by the running task reach the handlers below.
                    .PlayoutLogItemChangedEventDelegate = AddressOf HandlePlayoutLogItemChangedEventAsync : .PlayoutLogHoursChangedEventDelegate = AddressOf HandlePlayoutLogHoursChangedEventAsync : .PlayoutLogHourStartTimesUpdatedDelegate = AddressOf HandlePlayoutLogHourStartTimesUpdatedAsync
                    ' StartTask's result is read synchronously; a task that does not start is
                    ' removed from TaskManager.
                    If Not .StartTask().Result Then Await TaskManager.RemoveTaskAsync(.TaskGuid)
                End With
            End If
        Else
            ' The unschedule path follows the same steps as auto-schedule: validate, resolve
            ' dates, postpone if busy, then add, prepare and start.
            Dim unSecheduleMessage = TryCast(e.Message, Messaging.UnScheduleMessage)
            If unSecheduleMessage IsNot Nothing Then
                With unSecheduleMessage
                    ' A missing unschedule parameter set is reported and dropped without a retry
                    ' flag.
                    If .Params?.USParams Is Nothing Then
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.WriteLine(MyriadDatabaseCore6.My.Resources.SchedulingResources.ReceivedInvalidUnschedulerequestText)
                        Console.ResetColor()
                        Return
                    Else
                        .Params.USParams.ResolveDateRange()
                        Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReceivedUnschedulerequestForStation0ToScheduleFrom1To2Text, .Params.StationId, CType(.Params.USParams, Scheduling.UnScheduleParams).FirstHourUtc, CType(.Params.USParams, Scheduling.UnScheduleParams).LastHourUtc)
                    End If
                    Dim taskGuids = Me.TaskManager.GetExistingSchedulingTasks(AzureMethods.AzureStorage.StationId)

                    ' Only one scheduling task runs at a time, so this request is also postponed
                    ' while any are found.
                    If taskGuids.Any Then
                        'wenn bereits Scheduling-Tasks laufen, raus und Message für später aufheben
                        Console.WriteLine(MyriadDatabaseCore6.My.Resources.SchedulingResources.SchedulingTasksAlreadyRunningPostponingText, taskGuids.Count)
                        e.MarkMessageForRetry = NewQueueMessageEventArgs.RetryNeededEnum.ShouldRemoveAndUseInsteadQueueMessage
                        Return
                    End If
                    Dim unScheduleMyriadTask As MyriadTasks.UnScheduleMyriadTask = Await CreateMyriadTaskAsync(Of MyriadTasks.UnScheduleMyriadTask)(_InternalMyriadDatabase.FileLocations, _InternalMyriadDatabase.DatabaseName, Nothing, "Queue:" & e.Queue.GetQueueString(), 0, True)
                    If (Await TaskManager.AddNewTaskAsync(unScheduleMyriadTask)).Result Then
                        If Not (Await unScheduleMyriadTask.PrepareTaskAsync(.Params, Me.TaskManager)).Result Then Await TaskManager.RemoveTaskAsync(unScheduleMyriadTask.TaskGuid) : Return

                        With unScheduleMyriadTask
                            ' Only the hours-changed delegate is wired here; unlike auto-schedule,
                            ' no item or start-time delegates are set.
                            .PlayoutLogHoursChangedEventDelegate = AddressOf HandlePlayoutLogHoursChangedEventAsync
                            If Not .StartTask().Result Then Await TaskManager.RemoveTaskAsync(.TaskGuid)
                        End With
                    End If
                End With
            End If
        End If
        ' This is tested as a separate type check and does not depend on the scheduling branches
        ' above.
        If TypeOf e.Message Is ShutdownMessage Then
            Console.WriteLine(Localisation.My.Resources.GeneralResources.ReceivedShutdownMessageText)
            ' Any exception thrown by the dispatch call is caught so the handler can finish.
            Try
                DispatchService.Invoke(Async Sub()
                                       End Sub)
            Catch ex As Exception

            End Try

        End If
    End Sub
#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Forwards one log item change as a topic message once the change-type filter and the guards
    ''' below pass.
    ''' </summary>
    Public Async Function HandlePlayoutLogItemChangedEventAsync(sender As MyriadDatabaseCore6.ILog, e As MyriadDatabaseCore6.ILog.LogItemChangedEventArgs) As Task
        Select Case e.ChangeType
            ' Added, removed and moved items are not sent while the log is in a bulk change or
            ' while a MyriadLog is auto-scheduling. Other change types, except Refreshed, go
            ' straight on.
            Case MyriadDatabaseCore6.ILog.ItemChangeTypeEnum.Added, MyriadDatabaseCore6.ILog.ItemChangeTypeEnum.Removed, MyriadDatabaseCore6.ILog.ItemChangeTypeEnum.Moved
                Dim tlog As MyriadDatabaseCore6.MyriadLog = TryCast(sender, MyriadDatabaseCore6.MyriadLog)
                If sender.IsBulkChangeActive Or (tlog IsNot Nothing AndAlso tlog.AutoScheduleActive) Then Exit Function
            ' Refreshed changes are never forwarded.
            Case MyriadDatabaseCore6.ILog.ItemChangeTypeEnum.Refreshed
                Exit Function
        End Select
        With e
            ' A change that itself came from a received message is not sent back out, which would
            ' otherwise echo it around.
            If .IsReceivedMessage Then Exit Function

            ' Without a sender or a current messaging provider there is nowhere to send, so the
            ' change is dropped quietly.
            If sender Is Nothing OrElse RemoteEditEngine.Current?.AzureMessagingProvider Is Nothing Then Exit Function

            ' The topic is built from the PlayoutLogItemChange kind and the sender's station id
            ' written with invariant culture.
            Dim messageTopic As New TopicStructure(TopicStructure.TopicEnum.PlayoutLogItemChange, sender.StationId.ToInvariantString)
            Dim message = New Messaging.LogItemChangedMessage With {.e = e}
            Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(messageTopic, message)
        End With
    End Function

    ''' <summary>
    ''' Forwards hour changes. There is no change-type filter here, and it uses the same
    ''' PlayoutLogItemChange topic as item changes, wrapped in a LogHoursChangedMessage.
    ''' </summary>
    Public Async Function HandlePlayoutLogHoursChangedEventAsync(sender As MyriadDatabaseCore6.ILog, e As MyriadDatabaseCore6.ILog.LogHoursChangedEventArgs) As Task
        With e
            If .IsReceivedMessage Then Exit Function

            If sender Is Nothing OrElse RemoteEditEngine.Current?.AzureMessagingProvider Is Nothing Then Exit Function

            Dim messageTopic As New TopicStructure(TopicStructure.TopicEnum.PlayoutLogItemChange, sender.StationId.ToInvariantString)
            Dim message = New Messaging.LogHoursChangedMessage With {.e = e}
            Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(messageTopic, message)
        End With
    End Function

#Region "Is there anybody Out There"


#End Region

#End Region

#Region "Nested Types"

#End Region

End Class
