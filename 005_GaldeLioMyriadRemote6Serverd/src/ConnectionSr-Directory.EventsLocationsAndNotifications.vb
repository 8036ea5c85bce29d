' Serves remote client requests over the SignalR hub for directory registered events, directory
' location names and database notification subscriptions. Each method first finds the caller's
' remote connection from the hub's connection id and marks that a message arrived. It then runs a
' fixed series of gate checks. Any failing check returns an ObjectResult that carries a message
' instead of data. Only after every check passes does the method query the connection's database
' asynchronously and wrap the outcome in an ObjectResult. Notification subscriptions are also
' padded with blank entries and sorted before they are returned.
Imports System.Threading.Tasks
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.DatabaseCore
Imports GaldeLio.MyriadPlayoutCore6.DatabaseCore.Sql
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Serverd.ConnectionDatabase
Imports GaldeLio.MyriadRemote6.Serverd.Database
Imports Local = GaldeLio.MyriadRemote6.Serverd.My.Resources

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, ITasksSr, IConnectionSr, IDirectorySr, IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr


#Region "Directory"

#Region "Events"

    ''' <summary>
    ''' Returns the registered events for an application area as key/value pairs of id and name. The
    ''' checks run in this order: a station must be selected, the station must allow remote
    ''' directory management, and a directory database and contact permissions must be present.
    ''' </summary>
    Async Function ReadRegisteredEvents(applicationAreaId As Integer) As Task(Of ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))) Implements IDirectorySr.ReadRegisteredEvents
        DebugMethodEntry()
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' The received date is stamped before any check, so a request that is then rejected
            ' still counts as activity on the connection.
            connection.UpdateMessageReceivedDate()

            If connection.StationId < 0 Then
                DebugOutput(DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(Nothing, DatabaseResources.NoStationSelectedText)
            End If

            If Not connection.CanRemoteManageDirectory Then
                DebugOutput("Does not have Manage Directory feature")
                Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(Nothing, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
            End If

            ' A null MyriadUser makes the ?. chain give Nothing, so the request is treated as not
            ' logged in. A user that is not a Contact makes DirectCast throw, and the outer Catch
            ' handles that.
            If connection.DirectoryDatabase Is Nothing OrElse DirectCast(connection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                DebugOutput("Not logged in")
                Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(Nothing, Local.GeneralResources.NotLoggedInText)
            End If

            ' Database failures are returned to the caller inside the result without calling
            ' ReportError, unlike failures that reach the outer Catch.
            Try
                Dim result = Await connection.DirectoryDatabase.ReadRegisteredEventsAsync(applicationAreaId, True)
                Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(result)
            Catch ex As Exception
                Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(ex)
            End Try
        Catch ex As Exception
            ' This catch also handles connection lookup failures, such as a Nothing connection
            ' that throws on UpdateMessageReceivedDate.
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of KeyValuePair(Of Integer, String)))(ex)
        Finally
            DebugMethodExit()
        End Try
    End Function

#End Region

#Region "Location names"

    ''' <summary>
    ''' Uses the same gate sequence as ReadRegisteredEvents and returns the directory's location
    ''' names.
    ''' </summary>
    Async Function ReadDirectoryLocationNames() As Task(Of ObjectResult(Of List(Of String))) Implements IDirectorySr.ReadDirectoryLocationNames
        DebugMethodEntry()
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.StationId < 0 Then
                DebugOutput(DatabaseResources.NoStationSelectedText)
                Return New ObjectResult(Of List(Of String))(Nothing, DatabaseResources.NoStationSelectedText)
            End If

            If Not connection.CanRemoteManageDirectory Then
                DebugOutput("Does not have Manage Directory feature")
                Return New ObjectResult(Of List(Of String))(Nothing, RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
            End If

            If connection.DirectoryDatabase Is Nothing OrElse DirectCast(connection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
                DebugOutput("Not logged in")
                Return New ObjectResult(Of List(Of String))(Nothing, Local.GeneralResources.NotLoggedInText)
            End If

            Try
                Dim result = Await connection.DirectoryDatabase.ReadLocationNamesAsync(True)
                Return New ObjectResult(Of List(Of String))(result)
            Catch ex As Exception
                Return New ObjectResult(Of List(Of String))(ex)
            End Try
        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of String))(ex)
        Finally
            DebugMethodExit()
        End Try
    End Function

#End Region

#End Region

#Region "Database"

#Region "Notifications"

    ''' <summary>
    ''' A notificationClass of Nothing means no class filter. The gates are remote administration
    ''' enabled, logged in with general permissions, and CanEditDatabaseSettings. Only the first
    ''' rejection is written to the connection's log.
    ''' </summary>
    Async Function ReadNotificationSubscriptions(notificationClass As NotificationClassEnum?, notificationReference As String) As Task(Of ObjectResult(Of List(Of Subscription))) Implements IDatabaseSr.ReadNotificationSubscriptions
        DebugMethodEntry()
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If Not connection.CanRemoteAdminister Then
                connection.AddToLog(PlayoutStringResources.RejectedReadingNotificationSubscriptionsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
                Return New ObjectResult(Of List(Of Subscription)) With {.FailMessage = RemoteResources.RemoteAdminFeaturesNotEnabledErrorText}
            End If

            ' A missing user, missing permissions or missing General object all count as not
            ' logged in, so the dereference on the next check cannot hit Nothing.
            If connection.MyriadUser?.MyriadPermissions?.General Is Nothing Then
                Return New ObjectResult(Of List(Of Subscription)) With {.FailMessage = Local.GeneralResources.NotLoggedInText}
            End If

            If Not connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                DebugOutput("Doesn't have CanEditDatabaseSettings permissions")
                Return New ObjectResult(Of List(Of Subscription)) With {.FailMessage = PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsSoCannotReadTheNotificationSubscriptionsText}
            End If

            Dim result = Await connection.MyriadDatabase.NotificationManager.Storage.ReadSubscriptionsAsync(notificationClass, notificationReference)
            ' When storage gives no list, its result is passed back unchanged, so any failure
            ' message it carries reaches the client as it is.
            If result?.Result Is Nothing Then
                Return result
            End If

            Dim subscriptions = result.Result

            ' Add an empty subscription for each notification type that has none
            For Each notificationType As NotificationTypeEnum In [Enum].GetValues(GetType(NotificationTypeEnum))
                ' None is never padded.
                If notificationType <> NotificationTypeEnum.None Then
                    ' With a class filter, only types whose class matches the filter get
                    ' placeholders.
                    If notificationClass.HasValue Then
                        If Not notificationClass.Value.Equals(Subscription.GetNotificationClassForType(notificationType)) Then
                            Continue For
                        End If
                    End If

                    ' Types whose numeric value is a multiple of 1000 are skipped. For example,
                    ' 2000 is never padded, while 2001 is padded only when no existing
                    ' subscription already has that type.
                    If CInt(notificationType) Mod 1000 <> 0 AndAlso Not subscriptions.Any(Function(s) s.NotificationType = notificationType) Then
                        ' The placeholder sets only NotificationType, so every other field keeps
                        ' its default.
                        subscriptions.Add(New Subscription With {.NotificationType = notificationType})
                    End If
                End If
            Next

            ' The list is sorted by ChannelReference and then by type, and the sorted copy
            ' replaces the original.
            subscriptions = New List(Of Subscription)(subscriptions.OrderBy(Function(s) s.ChannelReference).ThenBy(Function(s) s.NotificationType))

            ___BRDebug.Append2(___BRDebug.DebugMode, String.Format("Result {0}", subscriptions?.ToString()))
            Return New ObjectResult(Of List(Of Subscription))(subscriptions)
        Catch ex As Exception
            ' Exceptions from storage or sorting end here, reported with the same connection error
            ' text as lookup failures.
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of List(Of Subscription))(ex)
        Finally
            DebugMethodExit()
        End Try
    End Function

#End Region

#End Region

End Class
