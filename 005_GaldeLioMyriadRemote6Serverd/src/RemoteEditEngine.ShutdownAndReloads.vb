Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.GeneralTimer
Imports GaldeLio.IlmClient
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.Owin.Cors
Imports Microsoft.Owin.Hosting
Imports Swashbuckle.Application
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports System.Web.Http.Owin
Imports System.Threading.Tasks
Imports Owin
Imports WebApiThrottle

Partial Public Class RemoteEditEngine
    Implements INotifyPropertyChanged

#Region " Methods "

    ''' <summary>
    ''' Awaiting a completed task keeps this a valid awaitable handler that finishes at once.
    ''' </summary>
    Public Async Function HandlePlayoutLogHourStartTimesUpdatedAsync(sender As MyriadLog, e As MyriadLog.HourStartTimesUpdatedEventArgs) As Task

        'THIS SPACE INTENTIONALLY LEFT BLANK.

        'REASON: We need to store the previous schedule data and use this to compare later changes. We don't want to store
        'ALL versions of the playout logs over the years but we may want to store the starttimes variation for the last x hours
        'so we can see the changes that occured to playout logs in the last week or so.

        'There is a need to reschedule events to suit real time communications and this can put dynamic logs out of sorts.
        'It can also put the manual scheduling breaks etc out of sync or line up.

        'This is a 2nd order problem and we really need the dynamic shuffling done before we consider this additional feature.
        Await Task.CompletedTask

    End Function

    ''' <summary>
    ''' Shutting down the schedule manager, timers etc..
    ''' </summary>
    ''' <remarks></remarks>
    Public Async Function ShutdownAsync() As Task

        ShutdownCalled = True

        ' Invoke runs synchronously on the dispatcher thread, so these are cleared before any
        ' teardown below starts.
        Me.Dispatcher.Invoke(Sub()

                                 Me.ConnectionWizard = Nothing

                                 Me.DatabaseWizard = Nothing

                                 Me.IlsClips = Nothing
                                 Me.IlsDownloadClips = Nothing
                                 Me.MonitoredMedia = Nothing
                                 Me.SendReceive = Nothing

                             End Sub)

        'close the azure comms channel.
        If Me.AzureMessagingProvider IsNot Nothing Then

            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.SERVICE, My.Resources.GeneralResources.DisconnectingFromEventNotificationProviderText)

            ' Disconnect is awaited before Dispose so the channel is closed before its resources
            ' are released.
            Await Me.AzureMessagingProvider.DisconnectAsync()

            Me.AzureMessagingProvider.Dispose()
            ' Clearing the provider makes the reload and notify methods skip sending any message
            ' once shutdown has begun.
            Me.AzureMessagingProvider = Nothing

        End If

        'call  ShutdownTaskSchedulerAsync() before disqonnection from Azure storage as the log hours methods use Azure storage.
        If AzureStorage.IsConnected = True Then

            Await Me.TaskManager.ShutdownTaskSchedulerAsync()

        End If

        ' This runs whether or not Azure storage is connected, unlike the scheduler shutdown
        ' above.
        Me.TaskManager.Shutdown()

        ' Unlike the other two timers this one has no null check, so it must exist by the time
        ' shutdown runs.
        _ProcessingTimer.Stop()
        _ConnectionExpiryTimer?.Stop()
        _HouseKeepingTimer?.Stop()

        If Me.ActiveConnections IsNot Nothing Then

            ' Walk backwards because RemoveConnectionAsync removes each connection from
            ' ActiveConnections, so a forward index would skip the entry after each removed one.
            For n As Integer = Me.ActiveConnections.Count - 1 To 0 Step -1

                Await Me.RemoveConnectionAsync(Me.ActiveConnections.Item(n))

            Next

        End If

        If Me._WebServicesHostv6 IsNot Nothing Then

            Me._WebServicesHostv6.Dispose()
            Me._WebServicesHostv6 = Nothing

        End If

        Me._WebServicesHostv6ForTesting?.Dispose()
        Me._WebServicesHostv6ForTesting = Nothing

        Me._UserTokenSqlNotifier?.StopNotification()
        Me._UserTokenSqlNotifier = Nothing

        ' Errors closing the database are swallowed so the file cache purge below still runs.
        Try

            If Me.InternalMyriadDatabase IsNot Nothing Then

                Me.InternalMyriadDatabase.CloseDatabase()
                Me.InternalMyriadDatabase = Nothing

            End If

        Catch ex As Exception

            'ignore this.

        End Try

        'finally purge the file caches to release memory.
        RESFileCache.PurgeAll()

    End Function

    ''' <summary>
    ''' Reload settings and notify anyone using our previous settings that they are invalid!
    ''' </summary>
    ''' <returns></returns>
    Friend Async Function TriggerDatabaseSettingsReloadAndNotifyAsync() As Task

        ' The reload is awaited first, so the change message is only sent once the new settings
        ' are in place.
        Await Me.ReloadInternalDatabaseSettingsAsync()

        'tell the services that the database settings have changed.
        If AzureMessagingProvider IsNot Nothing Then

            Dim topic = New TopicStructure(TopicStructure.TopicEnum.All)
            Dim msg As New SettingsChangedMessage With {.SettingsType = SettingsChangedMessage.SettingsTypeEnum.DatabaseSettings}

            Await AzureMessagingProvider.SendTopicMessageAsync(topic, msg)

        End If

    End Function

    ''' <summary>
    ''' Reload the database settings from the terminal_attributes
    ''' </summary>
    ''' <returns></returns>
    Friend Async Function ReloadInternalDatabaseSettingsAsync() As Task

        If Me.InternalMyriadDatabase IsNot Nothing Then

            Await Me.InternalMyriadDatabase.ReloadSettingsAsync(True)

        End If

    End Function

    ''' <summary>
    ''' Triggers a delayed reload of station attributes
    ''' </summary>
    ''' <remarks></remarks>
    Public Async Sub TriggerDelayedAttributeReloadAsync()

        'Ok to be called multiple times - we cancel and re-trigger when called.

        If _TriggerDelayedAttributeReloadCts IsNot Nothing Then

            ' Cancelling the pending delay debounces reloads: three calls 500 ms apart give one
            ' reload, 2000 ms after the last call.
            _TriggerDelayedAttributeReloadCts.Cancel()
            _TriggerDelayedAttributeReloadCts = Nothing

        End If

        _TriggerDelayedAttributeReloadCts = New CancellationTokenSource
        Dim cts = _TriggerDelayedAttributeReloadCts
        Dim token = _TriggerDelayedAttributeReloadCts.Token

        Try

            ' A cancelled token makes Task.Delay throw TaskCanceledException, which is caught and
            ' ignored below, so a superseded call never reloads.
            Await Task.Delay(2000, token)

            If token.IsCancellationRequested = False Then

                If Me.InternalMyriadDatabase IsNot Nothing Then

                    Await Me.InternalMyriadDatabase.CacheAllStationAttributesAsync()

                    If AzureMessagingProvider IsNot Nothing Then

                        SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.[REM], "TriggerStationAttributeReloadAsync() sending message to service")

                        Dim topic = New TopicStructure(TopicStructure.TopicEnum.All)
                        Dim msg As New SettingsChangedMessage With {.SettingsType = SettingsChangedMessage.SettingsTypeEnum.StationAttributes}

                        Await AzureMessagingProvider.SendTopicMessageAsync(topic, msg)

                    End If

                    'as we have just reloaded mark them as updated.
                    Me.InternalMyriadDatabase.WriteStationAttributesLastModifiedDate(DateTime.UtcNow)

                End If

            End If

            If _TriggerDelayedAttributeReloadCts Is cts Then

                _TriggerDelayedAttributeReloadCts = Nothing

            End If

        Catch ex As TaskCanceledException

            'ignore

        Catch ex As Exception

            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.[REM], "TriggerDelayedAttributeReloadAsync() failed: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Shuts down a connection and removes it from the active connections.
    ''' </summary>
    ''' <param name="connection"></param>
    ''' <returns></returns>
    Public Async Function RemoveConnectionAsync(connection As RemoteConnection) As Task(Of Boolean)

        ' A null connection is not an error; False tells the caller nothing was removed.
        If connection Is Nothing Then

            Return False

        End If

        SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.SERVICE, connection.GetShortSessionId(), String.Format(My.Resources.RemoteResources.RemovingConnectionValueText, connection?.MyriadUser?.LoginName))

        With connection

            If Not .IsGaldeLioSystemAccount Then

                .Logging.Add(AppLogItemStruct.SourceTypeEnum.SERVICE, .SessionId, My.Resources.RemoteResources.DeletingConnectionText)

            End If

            ' Shut the connection down before unhooking LogItemAdded, so log items raised during
            ' shutdown still reach RemoteConnectionLogItemAdded.
            Await .ShutdownConnectionAsync()

        End With

        RemoveHandler connection.LogItemAdded, AddressOf RemoteConnectionLogItemAdded

        ' ActiveConnections is changed only on the dispatcher thread, and Invoke blocks until the
        ' removal is done.
        Me.Dispatcher.Invoke(Sub()

                                 SyncLock (_ActiveConnectionsLock)
                                     Me.ActiveConnections.Remove(connection)
                                 End SyncLock

                             End Sub)

        ' The count is sent after the removal, so it already excludes this connection.
        SendCurrentConnectionCountToMetrics("ConnectionRemoved")

        Return True

    End Function
#End Region

End Class
