' Expires idle Anywhere remote connections and supplies shared helpers for Myriad tasks and media
' actions. A timer pass pokes Anywhere clients that have gone quiet. Once a client passes the
' configured timeout, the pass warns it, waits briefly for any new message, and removes it if none
' arrives. The pass then starts the timer again. The task helper opens a database and creates a
' typed task on it. The media handler re-raises an action locally, notifies connections subscribed
' to that media item, and publishes locally raised actions to the Azure media topic.
#Region "Imports"

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Timers
Imports System.Windows
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6.Extensions.CollectionExtensions
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.SharedSettings
Imports GaldeLio.MyriadRemote6.Core
Imports Newtonsoft.Json
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6


#End Region

Partial Public Class RemoteEditEngine
    Implements INotifyPropertyChanged

    Private Async Sub _ConnectionExpiryTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _ConnectionExpiryTimer.Elapsed
        Dim hubContext As IHubContext(Of ICallbackSr)
        Dim connectionTimeoutConfig As Integer

        'Get all the active anywhere connections
        Dim activeConnectionsToCheck As List(Of RemoteConnection) = Me.ActiveConnections.Where(Function(conn) conn.ConnectionType = SessionInformation.ConnectionTypeEnum.Anywhere).ToList

        If activeConnectionsToCheck.Count <> 0 Then
            hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)
            ' Read once per pass, and only when there is at least one Anywhere connection. The
            ' registry value falls back to SIGNALR_CONNECTION_TIMEOUT_SECONDS when absent.
            connectionTimeoutConfig = CInt(BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKLM, $"{GaldeLio.MyriadPlayoutCore6.PlayoutSettingsCore.SharedHkcuRegistryKey}\RemoteEditServer", "AnywhereConnectionTimeoutSeconds", SIGNALR_CONNECTION_TIMEOUT_SECONDS))

            ' Loops over a copy, so removals made during the pass do not disturb enumeration.
            For Each activeConnection In activeConnectionsToCheck.ToList
                ' Captured before any waiting so a later message can be detected by comparing
                ' against this value.
                Dim lastActivity As DateTime = activeConnection.LastMessageReceivedDateTimeUtc

                'Look at the lastactivity and see if left without closing cleanly
                If DateTime.UtcNow > lastActivity.AddSeconds(SIGNALR_CONNECTION_POKE_INTERVAL_SECONDS) Then
                    'Poke the client
                    If DateTime.UtcNow > activeConnection.LastPokedDateTimeUtc.AddSeconds(SIGNALR_CONNECTION_POKE_INTERVAL_SECONDS) AndAlso hubContext IsNot Nothing Then
                        ' Pokes are limited to one per poke interval by LastPokedDateTimeUtc. A
                        ' failed poke leaves that time unchanged, so it is retried on the next
                        ' pass.
                        Try
                            hubContext.Clients.Client(activeConnection.SessionId).Poke("")
                            activeConnection.LastPokedDateTimeUtc = DateTime.UtcNow
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' Checked separately from the poke. For example, with a timeout of 60 the
                ' connection is tested once more than 60 seconds have passed since its last
                ' message, even if it was just poked.
                If DateTime.UtcNow > lastActivity.AddSeconds(connectionTimeoutConfig) Then
                    Try


                        activeConnection.AddToLog(My.Resources.RemoteResources.TestingConnectionDueToPossibleTimeoutText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                        If hubContext IsNot Nothing Then
                            Try
                                hubContext.Clients.Client(activeConnection.SessionId).DeathIsComing("")

                                ' Gives the client up to 5000 ms, checked every 100 ms, to send
                                ' something that changes LastMessageReceivedDateTimeUtc.
                                Dim cts As New System.Threading.CancellationTokenSource(5000)

                                While Not cts.IsCancellationRequested AndAlso activeConnection.LastMessageReceivedDateTimeUtc = lastActivity
                                    Await Task.Delay(100)
                                End While

                                ' A message arrived before the deadline, so the connection is
                                ' kept. If sending the warning throws, the catch below lets
                                ' execution fall through to removal.
                                If Not cts.IsCancellationRequested Then Continue For
                            Catch ex As Exception
                            End Try
                        End If

                        activeConnection.AddToLog(My.Resources.RemoteResources.RemovingConnectionDueToTimeoutText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                        ' Not awaited, so the pass continues with the next connection while
                        ' removal proceeds.
                        RemoveConnectionAsync(activeConnection)

                    Catch ex As Exception
                    End Try
                End If
            Next
        End If

        ' Runs only after every connection has been checked, including any 5-second waits.
        _ConnectionExpiryTimer.Start()


    End Sub

#Region "Tasks"

     Friend Shared Async Function CreateMyriadTaskAsync(Of T As MyriadTaskBase)(fileLocations As FileLocationsClass, myriadDatabaseName As String, Optional myriadUser As MyriadUser = Nothing, Optional sessionId As String = Nothing, Optional callbackId As Integer = 0, Optional autoRemoveOnCompletion As Boolean = False) As Task(Of T)

        Dim db As New MyriadDatabase(fileLocations, myriadDatabaseName, myriadUser, False)

        ' If the database fails to open, no task is created and Nothing is returned.
        If Await db.OpenDatabaseAsync(sessionId) Then

            ' DirectCast throws if the created task is not of type T, so the type passed must
            ' match what CreateNewMyriadTaskAsync builds.
            Dim newTask = DirectCast(Await db.Tasks.CreateNewMyriadTaskAsync(sessionId, GetType(T)), T)
            newTask.CallbackId = callbackId
            newTask.AutoRemoveOnCompletion = autoRemoveOnCompletion
            Return newTask

        End If

        Return Nothing

    End Function


    Private Shared Async Sub MyriadTaskMediaActionEventHandler(sender As MyriadMedia, e As MyriadMedia.MyriadMediaActionEventArgs)
        Try
            ' Raised directly on the internal database's media, since this handler is where the
            ' action is received.
            Current.InternalMyriadDatabase.Media.TriggerActionEvent(e) 'As we have no handlers - so we just trigger it here.
        Catch ex As Exception
        End Try

        ' Connection notifications and publishing both happen only while Azure storage is
        ' connected.
        If AzureStorage.IsConnected Then
            For Each conn In Current.GetActiveConnections
                Try
                    Dim subscriber = conn.GetMediaNotificationForMediaId(CInt(e.MediaId))
                    ' Only connections holding a notification for this media id are triggered.
                    ' Failures are swallowed per connection, so one failure does not stop the
                    ' others.
                    If subscriber.Value IsNot Nothing Then conn.MediaNotificationTriggered(subscriber.Value.SqlNotification, Nothing)
                Catch ex As Exception
                End Try
            Next

            Try
                If sender IsNot Nothing Then
                    ' Actions that arrived as messages are not published again, so they do not
                    ' echo back through the topic.
                    If Not e.IsReceivedMessage Then 'Then It has to be pushed
                        If Current?.AzureMessagingProvider IsNot Nothing Then
                            Dim topic = New ServiceMessaging.TopicStructure(ServiceMessaging.TopicStructure.TopicEnum.Media)
                            Dim message As New MediaActionMessage With {.e = e}

                            Await Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
                        End If
                    End If
                End If


            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region


End Class
