' Handles client calls on a SignalR hub. One call reads a station's playout log items for a range
' of hours, and two calls send notifications. Each call finds the caller's RemoteConnection from
' the SignalR connection id and refreshes its last-message date. The outcome goes back wrapped in
' an ObjectResult, and any exception also comes back as an ObjectResult, so errors reach the
' client and are never thrown across the hub. Both notification calls check their arguments first,
' then require a logged-in user with general permissions, and record each send outcome in the
' connection's own log.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCoreGrpc6.Interfaces
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Credentials"
#End Region

#Region "Stations"

#Region "Device Management"
#End Region

#End Region

#Region "Timeslot Patterns"
#End Region

#Region "Timeslots"
#End Region

#Region "Assets"
#End Region

#Region "Library"
#End Region

#Region "Tasks"
#End Region

#Region "Security"
#End Region

#Region "Permissions"
#End Region

#Region "Publishing"
#End Region

#Region "Log"

    ''' <summary>
    ''' Reads the display items for a range of sequence bases from the station's playout log. Each
    ''' item is then adjusted for the calling client before the list goes back as LogItems.
    ''' </summary>
    Public Async Function ReadDisplayItemsForHoursAsync(stationId As Integer, startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As Task(Of ObjectResult(Of LogItems))
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "stationId" & stationId, "ReadDisplayItemsForHoursAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 213)
        Try
            ' If no connection matches the id, the next call on conn raises an exception. The
            ' Catch block turns that into an error result.
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()
            Dim playoutLog As MyriadLog = GetPlayoutLog(stationId)
            Dim items As List(Of LogItem) = Await playoutLog.ReadDisplayItemsForHoursAsync(startSequenceBase, endSequenceBase, populateMissingSequences, ReadDisplayItemsInfoEnum.None, Nothing, True)
            ' Sanitising defaults to the remote log editor mode. It switches to on-air studio mode
            ' only when the client has a playout remote manager client flagged as the on-air
            ' controller. A client with no manager client, or one that is not the controller,
            ' keeps the editor mode.
            Dim connMode As RemoteEditEngine.SanitiseLogItemConnModeEnum = RemoteEditEngine.SanitiseLogItemConnModeEnum.RemoteLogEditor
            If conn.PlayoutRemoteManagerClient IsNot Nothing AndAlso conn.PlayoutRemoteManagerClient.IsOnAirController Then
                connMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.OnAirStudioRemote
            End If
            ' A Nothing list is not sanitised and is passed straight into LogItems.
            If items IsNot Nothing Then
                For Each item As LogItem In items
                    ' Each item is changed in place. The change depends on the playout log, the
                    ' chosen mode, and whether the client supports multiple attributes and time
                    ' stretching. That means two clients can receive different forms of the same
                    ' items.
                    RemoteEditEngine.SanitiseLogItem(item, playoutLog, connMode, conn.ClientSupportsMultipleAttributes, conn.ClientSupportsTimeStretching)
                Next
            End If
            ___BRDebug.Append2(___BRDebug.DebugMode, String.Format("Result {0}", If(items Is Nothing, "nothing", items.ToString())))
            Return New ObjectResult(Of LogItems)(New LogItems(items))
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' The exception itself is carried back to the client inside the result.
            Return New ObjectResult(Of LogItems)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "ReadDisplayItemsForHoursAsync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Log.vb", 241)
        End Try
    End Function

#End Region

#Region "Next Log"
#End Region

#Region "Running Log"
#End Region

#Region "History"
#End Region

#Region "Profanity Check"
#End Region

#Region "Reports"
#End Region

#Region "Audio Analysis"

#End Region

#Region "News"
#End Region

#Region "PublicFeeds"
#End Region

#Region "Rundown"
#End Region

#Region "Shared and Shares"
#End Region

#Region "Download MyriadData"
#End Region

#Region "Categories"
#End Region

#Region "Automation"
#End Region

#Region "Downloaders"

#End Region

#Region "Presenter"
#End Region

#Region "Sport Event"
#End Region

#Region "Meta Data Store"
#End Region

#Region "Network"
#End Region

#Region "TTS"
#End Region

#Region "ImporterGroups"


#End Region

#Region "DataSync in/out"
#End Region

#Region "Notifications"

    ''' <summary>
    ''' Builds a notification channel from client JSON and sends a simple notification through it to
    ''' the given destinations. The result lists which destinations succeeded and which failed.
    ''' </summary>
    Public Async Function SendNotificationToChannel(jChannel As JObject, params As NotificationParams, destinations As List(Of String)) As Task(Of ObjectResult(Of ChannelBase.SendSimpleNotificationResult))
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "SendNotificationToChannel", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Database.vb", 573)
        Try
            Dim channelType As ChannelTypeEnum
            ' ChannelType is parsed without regard to case, so "email" and "Email" both resolve to
            ' Email. A missing or unrecognised value returns a fail message before any other work
            ' is done.
            If Not [Enum].TryParse(Of ChannelTypeEnum)(CStr(jChannel("ChannelType")), True, channelType) Then
                Return New ObjectResult(Of ChannelBase.SendSimpleNotificationResult) With {.FailMessage = PlayoutStringResources.InvalidNotificationChannelWasSuppliedText}
            End If
            ' Type names in the JSON are not used to choose a type. The concrete class comes only
            ' from the Select Case below.
            Dim serializer As New JsonSerializer With {.TypeNameHandling = TypeNameHandling.None}
            Dim channel As ChannelBase = Nothing
            ' Only Email and Pushover are built. Any other valid enum value leaves channel as
            ' Nothing and is rejected by the next check.
            Select Case channelType
                Case ChannelTypeEnum.Email
                    channel = jChannel.ToObject(Of EmailChannel)(serializer)
                Case ChannelTypeEnum.Pushover
                    channel = jChannel.ToObject(Of PushoverChannel)(serializer)
            End Select
            If channel Is Nothing Then
                Return New ObjectResult(Of ChannelBase.SendSimpleNotificationResult) With {.FailMessage = PlayoutStringResources.NoNotificationChannelWasSuppliedErrorText}
            End If
            If params Is Nothing OrElse params Is Nothing Then
                Return New ObjectResult(Of ChannelBase.SendSimpleNotificationResult) With {.FailMessage = PlayoutStringResources.NoNotificationSubscriptionsWereSuppliedText}
            End If
            ' A missing or empty destination list is rejected. These argument checks all run
            ' before the connection lookup, so a rejected call does not refresh the connection's
            ' message date.
            If destinations Is Nothing OrElse destinations.Count = 0 Then
                Return New ObjectResult(Of ChannelBase.SendSimpleNotificationResult) With {.FailMessage = PlayoutStringResources.NoNotificationDestinationsWereSuppliedErrorText}
            End If
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With conn
                .UpdateMessageReceivedDate()
                ' The null-conditional chain treats a missing user, a missing permissions object
                ' or a missing General permission as not logged in.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Return New ObjectResult(Of ChannelBase.SendSimpleNotificationResult) With {.FailMessage = GeneralResources.NotLoggedInText}
                End If
            End With
            Dim result As ChannelBase.SendSimpleNotificationResult = Await channel.SendSimpleNotificationAsync(params, destinations)
            ' Successes and failures are logged separately, so a partial send writes both entries.
            ' For example, with three destinations where two succeed, one entry names the two sent
            ' and another names the one that failed.
            If result.SuccessfullySent.Count > 0 Then
                conn.AddToLog(String.Format(PlayoutStringResources.SentNotificationToValueText, String.Join(", ", result.SuccessfullySent)), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            End If
            If result.FailedToSend.Count > 0 Then
                conn.AddToLog(String.Format(PlayoutStringResources.FailedToSendNotificationToValueText, String.Join(", ", result.FailedToSend)), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            End If
            ___BRDebug.Append2(___BRDebug.DebugMode, String.Format("Result {0}", result.ToString()))
            Return New ObjectResult(Of ChannelBase.SendSimpleNotificationResult)(result)
        Catch ex As Exception
            ' Every exception is reported with the same resource text, including failures inside
            ' the channel send.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of ChannelBase.SendSimpleNotificationResult)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "SendNotificationToChannel", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Database.vb", 636)
        End Try
    End Function

    ''' <summary>
    ''' Sends a notification of the given type and reference through the database's notification
    ''' manager. The manager chooses the channels and destinations, so the caller supplies no
    ''' destinations here.
    ''' </summary>
    Public Async Function SendNotification(notificationType As NotificationTypeEnum, notificationReference As String, params As NotificationParams) As Task(Of ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult)))
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "SendNotification", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Database.vb", 641)
        Try
            ' Missing params are rejected before the connection is looked up or the login is
            ' checked.
            If params Is Nothing OrElse params Is Nothing Then
                Return New ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult)) With {.FailMessage = PlayoutStringResources.NoNotificationSubscriptionsWereSuppliedText}
            End If
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With conn
                .UpdateMessageReceivedDate()
                ' Uses the same login check as SendNotificationToChannel.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
                    Return New ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult)) With {.FailMessage = GeneralResources.NotLoggedInText}
                End If
            End With
            ' The database reached through the caller's connection does the lookup and sending.
            ' The per-channel results come back inside its own ObjectResult.
            Dim result As ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult)) = Await conn.MyriadDatabase.NotificationManager.SendNotificationAsync(notificationType, notificationReference, params)
            ' The log entry records success whenever a result list exists, even if channels inside
            ' it report failed destinations. Only a Nothing list is logged as a failure.
            If result.Result IsNot Nothing Then
                conn.AddToLog(String.Format(PlayoutStringResources.SentValueNotificationText, notificationType), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            Else
                conn.AddToLog(String.Format(PlayoutStringResources.FailedToSendValueNotificationText, notificationType), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
            End If
            ___BRDebug.Append2(___BRDebug.DebugMode, String.Format("Result {0}", result.ToString()))
            Return New ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult))(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' Any exception from the lookup or the manager comes back as an error result, matching
            ' the other calls.
            Return New ObjectResult(Of List(Of ChannelBase.SendSimpleNotificationResult))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "SendNotification", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Database.vb", 676)
        End Try
    End Function

#End Region

#Region "Devices"
#End Region

#Region "Edit Sessions"
#End Region

#Region "Software Updates"
#End Region

#Region "Pusher"
#End Region

#Region "Cloud"
#End Region

#Region "Recordings"
#End Region

#Region "Integrations"

#End Region

#Region "AuditLog"
#End Region

#Region "RadioPlayerService"
#End Region

#Region "NLD Feeds"
#End Region

#Region "Encoder"
#End Region

#Region "OCP"
#End Region

End Class
