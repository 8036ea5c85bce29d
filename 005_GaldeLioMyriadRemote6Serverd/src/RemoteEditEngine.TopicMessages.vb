' Forwards change notifications that arrive on the messaging provider's topics to connected remote
' edit clients, and reloads settings when all settings change. The handler tries each known
' message type in turn with TryCast and returns after the first match. Media and log messages take
' a snapshot of the active connections under _ActiveConnectionsLock, then ask each connection for
' its matching registered notification and fire it outside the lock. A full settings change
' reconnects to Azure storage, refreshes the OpenApi read and write keys, brings the shared
' authorization key lists in line through BringKeysInLine, and reloads the database settings.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data

#If ((NETCOREAPP AndAlso (TESTMODE OrElse SPOTSERVER)) OrElse (ENABLE_MODULE_REMOTEEDIT AndAlso Not BUILD_PLAYOUT_ONLY)) Then

Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Helpers.Converters
Imports GaldeLio.MyriadNewsDatabaseCore6.Models.RemoteEditModels
Imports GaldeLio.MyriadPlayoutCore6.Events
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class RemoteEditEngine
    Implements INotifyPropertyChanged

#Region "Messaging"

    ''' <summary>
    ''' Runs for every topic message. A message that matches none of the four handled types, or a
    ''' settings message of another type, ends the handler without any action.
    ''' </summary>
    Private Async Sub AzureMessagingProvider_NewTopicMessage(sender As IMessagingProvider, e As NewTopicMessageEventArgs) Handles AzureMessagingProvider.NewTopicMessage
        Dim mediaMessage As MyriadDatabaseCore6.Messaging.MediaActionMessage = TryCast(e.Message, MyriadDatabaseCore6.Messaging.MediaActionMessage)

        If mediaMessage IsNot Nothing Then
            ' Flags the event data as having come in over the topic before any connection sees it.
            mediaMessage.e.IsReceivedMessage = True

            Try
                Dim activeConnectionsCopy As List(Of RemoteConnection)

                SyncLock _ActiveConnectionsLock
                    ' Copies the list while holding the lock so that the loop below runs without
                    ' the lock, and connections added or removed meanwhile do not affect it.
                    activeConnectionsCopy = ActiveConnections.Select(Function(conn) conn).ToList()
                End SyncLock

                If activeConnectionsCopy IsNot Nothing AndAlso activeConnectionsCopy.Count <> 0 Then
                    For Each conn In activeConnectionsCopy
                        ' Every active connection is asked, because media changes are not filtered
                        ' by hour the way log changes are.
                        Dim notification = conn.GetMediaNotificationForMediaId(CInt(mediaMessage.e.MediaId))

                        ' A connection that gives back no notification for this media id is
                        ' skipped.
                        If notification.Value IsNot Nothing Then
                            conn.MediaNotificationTriggered(notification.Value.SqlNotification, Nothing)
                        End If
                    Next
                End If

            Catch ex As Exception
                ' An exception from any connection ends the loop, so the connections after it get
                ' no notification. The error is reported and logged rather than rethrown.
                Dim errorMainString As String = ___BRDebug.ReportError("distributing Log change notification to connected users", ex, True)
                SharedLogging.Add(MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.General, errorMainString)

            End Try

            Return
        End If

        Dim logMessage As MyriadDatabaseCore6.Messaging.LogItemChangedMessage = TryCast(e.Message, MyriadDatabaseCore6.Messaging.LogItemChangedMessage)

        If logMessage IsNot Nothing Then
            logMessage.e.IsReceivedMessage = True

            Try
                ' The topic reference is read as the hour id. A reference that cannot be converted
                ' throws, and the Catch below handles it.
                Dim hourId As Integer = CInt(e.Topic.TopicReference)
                Dim activeConnectionsCopy As List(Of RemoteConnection)

                SyncLock _ActiveConnectionsLock
                    ' Only connections still waiting on this hour are notified. The filter runs
                    ' inside the lock, so the result is a separate list.
                    activeConnectionsCopy = ActiveConnections.Where(Function(conn) conn.PendingNotificationHourIDs.Contains(hourId)).ToList()
                End SyncLock

                If activeConnectionsCopy IsNot Nothing AndAlso activeConnectionsCopy.Count <> 0 Then
                    For Each conn In activeConnectionsCopy
                        ' The notification is looked up by the base UTC date of the changed item's
                        ' sequence.
                        Dim notification = conn.GetLogNotificationForDate(logMessage.e.ItemSequence.SequenceBaseDateTimeUtc())

                        If notification.Value IsNot Nothing Then
                            conn.LogNotificationTriggered(notification.Value.SqlNotification, Nothing)
                        End If
                    Next
                End If

            Catch ex As Exception
                Dim errorMainString As String = ___BRDebug.ReportError("distributing Log change notification to connected users", ex, True)
                SharedLogging.Add(MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.General, errorMainString)

            End Try

            Return
        End If

        Dim logHoursMessage As MyriadDatabaseCore6.Messaging.LogHoursChangedMessage = TryCast(e.Message, MyriadDatabaseCore6.Messaging.LogHoursChangedMessage)

        If logHoursMessage IsNot Nothing Then
            logHoursMessage.e.IsReceivedMessage = True

            Try
                Dim hourId As Integer = CInt(e.Topic.TopicReference)
                Dim activeConnectionsCopy As List(Of RemoteConnection)

                SyncLock _ActiveConnectionsLock
                    activeConnectionsCopy = ActiveConnections.Where(Function(conn) conn.PendingNotificationHourIDs.Contains(hourId)).ToList()
                End SyncLock

                If activeConnectionsCopy IsNot Nothing AndAlso activeConnectionsCopy.Count <> 0 Then
                    For Each conn In activeConnectionsCopy
                        ' A change that covers several hours looks up the notification by its
                        ' start and end hours rather than by a single date.
                        Dim notification = conn.GetLogNotificationForDateRange(logHoursMessage.e.StartHourUtc, logHoursMessage.e.EndHourUtc)

                        If notification.Value IsNot Nothing Then
                            conn.LogNotificationTriggered(notification.Value.SqlNotification, Nothing)
                        End If
                    Next
                End If

            Catch ex As Exception
                Dim errorMainString As String = ___BRDebug.ReportError("distributing Log change notification to connected users", ex, True)
                SharedLogging.Add(MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.General, errorMainString)

            End Try

            Return
        End If

        Dim settingsMessage As MyriadDatabaseCore6.Messaging.SettingsChangedMessage = TryCast(e.Message, MyriadDatabaseCore6.Messaging.SettingsChangedMessage)

        'If this message was not a settings message then return
        If settingsMessage Is Nothing Then Return

        ' Other settings types are ignored here. Only a change to all settings triggers the
        ' reload.
        If settingsMessage.SettingsType = MyriadDatabaseCore6.Messaging.SettingsChangedMessage.SettingsTypeEnum.AllSettings Then
            ' Reconnects and reloads the stored settings so that CurrentSettings below holds the
            ' new values.
            Dim connectToAzureResult = Await MyriadDatabaseCore6.AzureMethods.AzureStorage.ConnectToAzureAsync(True, My.Application.SharedSettings.ProfileName, AzureInfo.GetVaultTenantId(), AzureInfo.GetVaultAppId(), AzureInfo.GetVaultPassword(), True)

            If connectToAzureResult Is Nothing OrElse Not connectToAzureResult.Result Then
                Console.ForegroundColor = ConsoleColor.Red
                ' If the result itself is Nothing, the ?. call yields Nothing and the
                ' concatenation turns it into a string, so the line still prints.
                Console.WriteLine(connectToAzureResult?.FailOrExceptionMessage() & "")
                Console.ResetColor()

            Else
                Try
                    ' RESSettings holds JSON. Malformed content throws and is printed by the Catch
                    ' below, which also skips the database reload.
                    Dim resSettings As AzResSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AzResSettings)(MyriadDatabaseCore6.AzureMethods.AzureStorage.CurrentSettings.RESSettings)

                    If resSettings IsNot Nothing Then
                        My.Application.AzureResSettings = resSettings

                        ' A read key is copied only when the settings supply one, so a missing key
                        ' list leaves the current key in place.
                        If MyriadDatabaseCore6.AzureMethods.AzureStorage.CurrentSettings?.PlayoutAPIKeys?.OpenApi?.ReadKeys?.FirstOrDefault().Value IsNot Nothing Then
                            My.Application.RemoteEditServerSettings.OpenApi.ReadKey = MyriadDatabaseCore6.AzureMethods.AzureStorage.CurrentSettings.PlayoutAPIKeys.OpenApi.ReadKeys.FirstOrDefault().Value
                        End If

                        If MyriadDatabaseCore6.AzureMethods.AzureStorage.CurrentSettings?.PlayoutAPIKeys?.OpenApi?.WriteKeys?.FirstOrDefault().Value IsNot Nothing Then
                            My.Application.RemoteEditServerSettings.OpenApi.WriteKey = MyriadDatabaseCore6.AzureMethods.AzureStorage.CurrentSettings.PlayoutAPIKeys.OpenApi.WriteKeys.FirstOrDefault().Value
                        End If

                        ' The lists are brought in line with the settings, so keys no longer
                        ' in the settings stop being accepted.
                        Dim newReadKeys As New List(Of String) From {My.Application.RemoteEditServerSettings.OpenApi.ReadKey}
                        ' Each list begins with exactly one OpenApi key, so every older key is
                        ' dropped when the lists are brought in line.
                        Dim newWriteKeys As New List(Of String) From {My.Application.RemoteEditServerSettings.OpenApi.WriteKey}

                        ' The key stored in the station info is preferred. When it is blank and
                        ' storage is connected, the key from the Azure settings is used instead.
                        Dim brApiKey As String = Current.InternalMyriadDatabase.GetStationInfo(0)?.BRApiKey

                        If String.IsNullOrWhiteSpace(brApiKey) AndAlso MyriadDatabaseCore6.AzureMethods.AzureStorage.IsConnected Then brApiKey = MyriadDatabaseCore6.AzureMethods.AzureStorage.CurrentSettings.BRApiKey

                        ' This key goes only into the read list, so it grants read access and not
                        ' write access.
                        If brApiKey > "" Then
                            newReadKeys.Add(brApiKey)
                        End If

                        ' Current keys are added before old ones are removed, so the lists are
                        ' never empty while requests are checked.
                        BringKeysInLine(MyriadDatabaseCore6.Connections.AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys, newReadKeys)
                        BringKeysInLine(MyriadDatabaseCore6.Connections.AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys, newWriteKeys)
                    End If

                    ' This step and the reload run even when the JSON deserialized to Nothing, as
                    ' long as no exception occurred.
                    Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReloadingDatabaseSettingsAfterAzureSettingsReloadText)

                    Await InternalMyriadDatabase.ReloadSettingsAsync(True)

                Catch ex As Exception
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.FailedAzureRessettingsDoesNotContainValidDataColonText, ex.Message))
                    Console.ResetColor()
                End Try

            End If
        End If
    End Sub

    ''' <summary>Adds the wanted keys the list lacks, then removes the keys it holds that are no longer wanted.</summary>
    Private Shared Sub BringKeysInLine(keys As ICollection(Of String), wanted As List(Of String))
        ' Checking Contains first keeps a key that is already present from being added twice. For
        ' example, keys {A,B} with wanted {B,C} becomes {A,B,C}.
        For Each apiKey In wanted
            If Not keys.Contains(apiKey) Then keys.Add(apiKey)
        Next

        ' The loop runs over a copy, so removing keys does not change the collection being
        ' enumerated. Continuing the example, A is removed, which leaves {B,C}.
        For Each apiKey In keys.ToList()
            If Not wanted.Contains(apiKey) Then keys.Remove(apiKey)
        Next
    End Sub

#End Region

End Class

#End If
