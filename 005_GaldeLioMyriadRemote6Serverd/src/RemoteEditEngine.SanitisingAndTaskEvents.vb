' Handles the server's runtime events and shapes items before they reach remote clients. Changes
' to the connection list log connects and disconnects and close each departing connection.
' Task-manager events update the local task list through the dispatcher, push a notice to a
' per-user SignalR group and echo to the console. A housekeeping timer trims the file cache and
' sends metrics, and a SQL notification purges cached user-token validation when the token table
' changes. The shared Sanitise methods change log and media items in place, with SanitiseLogItem
' calling SanitiseMediaItem for the attached media item.
Option Explicit On
Option Strict On

Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class RemoteEditEngine

#Region "RES Events & Functionality"
    ' Methods for communicating with remote clients

    Private Sub _ActiveConnections_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _ActiveConnections.CollectionChanged

        ' OldItems is filled for removals and replacements, so a replaced connection is logged as
        ' disconnected here and its successor as connected below.
        If e.OldItems IsNot Nothing Then
            For Each item As RemoteConnection In e.OldItems
                ' System-account sessions are not logged, but they are still closed below.
                If Not item.IsGaldeLioSystemAccount Then

                    SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.CaptureStation, item.GetShortSessionId(), String.Format(RemoteResources.ValueDisconnectedSessionDurationValueText, item.MyriadUser.LoginName, GetSessionDurationText(item)))
                End If
                ' Close runs for every departing connection, after the disconnect line is logged,
                ' so the duration is read before anything is torn down.
                item.Close()
            Next
        End If

        If e.NewItems IsNot Nothing Then
            For Each item As RemoteConnection In e.NewItems
                If Not item.IsGaldeLioSystemAccount Then
                    SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.CaptureStation, item.GetShortSessionId(), String.Format(RemoteResources.ItemConnectedText, item.MyriadUser.LoginName))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Duration is measured in UTC on both sides. The "hh" format gives only the hours part of the
    ''' TimeSpan, so days drop out: a 26 h 5 min session shows as "02:05:00".
    ''' </summary>
    Private Function GetSessionDurationText(conn As RemoteConnection) As String
        Dim Duration = Now.ToUniversalTime - conn.ConnectDateTimeUtc
        Return Duration.ToString("hh\:mm\:ss")
    End Function

    ''' <summary>
    ''' Sanitises a media item to remove juju in IDs, paths, etc that provide no benefit.
    ''' </summary>
    ''' <param name="item">The logitem to fix.</param>
    ''' <remarks>This intentionally defers to menory savings at the cost of some cpu.  It will generate a lot of GC during serialisation.</remarks>
    Public Shared Sub SanitiseMediaItem(ByRef item As MediaItem, supportsMultiAttributes As Boolean)
        If item IsNot Nothing Then
            With item
                ' Only playable content types lose their folder, for example "D:\Media\a.wav"
                ' becomes "a.wav"; other content types keep their full location here.
                If Not String.IsNullOrWhiteSpace(.MediaLocation) Then
                    Select Case .ContentType
                        Case MediaContentTypesEnum.Audio,
                             MediaContentTypesEnum.Video,
                             MediaContentTypesEnum.BroadcastStream
                            .MediaLocation = IO.Path.GetFileName(.MediaLocation)
                    End Select
                End If



                If HasItems(.ImageLocations) Then
                    For Each image In .ImageLocations
                        If image IsNot Nothing Then
                            ' VB compares a Nothing string as empty, so this test skips both
                            ' Nothing and "" locations without a separate null check.
                            If image.Location > "" Then
                                image.Location = IO.Path.GetFileName(image.Location)
                            End If

                            If image.MediumThumbnailLocation > "" Then
                                image.MediumThumbnailLocation = IO.Path.GetFileName(image.MediumThumbnailLocation)
                            End If

                            If image.SmallThumbnailLocation > "" Then
                                image.SmallThumbnailLocation = IO.Path.GetFileName(image.SmallThumbnailLocation)
                            End If
                        End If
                    Next
                End If


                If Not supportsMultiAttributes Then
                    ' Clears these flag bits from InformationLevel with And Not and leaves every
                    ' other bit as it was.
                    .InformationLevel = .InformationLevel And Not (MediaItemAdditionalInfoEnum.CustomIdsOnly Or MediaItemAdditionalInfoEnum.DuplicatesOnly Or MediaItemAdditionalInfoEnum.DuplicatesOnly Or MediaItemAdditionalInfoEnum.HasDuplicates Or MediaItemAdditionalInfoEnum.HasValidatedReports Or MediaItemAdditionalInfoEnum.IsDuplicate Or MediaItemAdditionalInfoEnum.RelationshipsOnly Or MediaItemAdditionalInfoEnum.ValidatedReportsOnly)

                    ' ToList runs the query before Clear, so the filtered copy survives. A
                    ' deferred query would enumerate the list after it had been emptied.
                    If .ItemAttributes.Count > 0 Then
                        ' Only keep media attributes that are song writer and singer or owner.  Must not be station specific attributes.
                        Dim filteredAttributes = (From i In .ItemAttributes Where
                                                  i.StationId = 0 AndAlso
                                                  CType(i, SimpleItemAttribute).AttributeType = AttributeTypeInfo.AttributesTypeEnum.PlayCount AndAlso
                                                  i.AttributeIndex <= CType(AttributeTypeInfo.PlayCount.ArtistSinger, Integer)).ToList

                        .ItemAttributes.Clear()

                        .ItemAttributes.AddRange(filteredAttributes)
                    End If
                End If


                ' Related items are sanitised recursively with the same flag, so a whole relation
                ' chain is reduced in one call.
                If .RelatedMediaItems IsNot Nothing Then
                    For Each relatedItem In .RelatedMediaItems
                        SanitiseMediaItem(relatedItem, supportsMultiAttributes)
                    Next
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Sanitises an item to remove any properties and values not relevant to a particular client.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <remarks>This is the full sanitise function which calls into the simplified form as used by the
    ''' Multimedia library RemoteDelta functions.</remarks>
    Public Shared Sub SanitiseLogItem(ByRef item As LogItem, myriadLog As MyriadLog, connectionMode As SanitiseLogItemConnModeEnum, supportsMultiAttributes As Boolean, supportsTimeStretching As Boolean)

        ' Because it potentially has a smaller loading time, reduce MediaItem here as well (so this and the above should generally be in sync).
        If item IsNot Nothing Then
            ' Mutates the item in place; ByRef would also let a caller see a replaced reference.
            With item
                ' Typeset Sanitisation
                If Not supportsMultiAttributes Then

                    Select Case .ItemType
                        ' A client without multi-attribute support receives such items typed as
                        ' plain songs.
                        Case MyriadItemTypes.MultiAttributeItem
                            .ItemType = MyriadItemTypes.Song
                    End Select
                End If

                ' Zeroing the play rate and clearing only the UseTimeStretch bit leaves the other
                ' auto-trim modes active.
                If Not supportsTimeStretching Then
                    .AutoTrimPlayRate = 0
                    .AutoTrimMode = .AutoTrimMode And Not LogItem.AutoTrimModeEnum.UseTimeStretch
                End If

                ' Keeps media-item reduction in step with SanitiseMediaItem, so log-item sends
                ' strip paths the same way.
                If .MediaItem IsNot Nothing Then
                    With item
                        SanitiseMediaItem(.MediaItem, supportsMultiAttributes)
                    End With
                End If

                ' Empty collections are replaced by Nothing, so consumers of a sanitised item must
                ' handle Nothing rather than an empty list.
                If .VolumePoints IsNot Nothing AndAlso .VolumePoints.Count = 0 Then
                    .VolumePoints = Nothing
                End If

                If .Notes IsNot Nothing AndAlso .Notes.Count = 0 Then
                    .Notes = Nothing
                End If

                If .EndTriggers IsNot Nothing AndAlso .EndTriggers.Count = 0 Then
                    .EndTriggers = Nothing
                End If

                ' Cleared when every element equals 0. This also covers an empty collection,
                ' because Any returns False.
                If .Information IsNot Nothing AndAlso Not .Information.Any(Function(s) Not s.Equals(0)) Then
                    .Information = Nothing
                End If

                ' Same rule for strings: cleared when all entries are Nothing, empty or
                ' whitespace.
                If .InformationString IsNot Nothing AndAlso Not .InformationString.Any(Function(s) Not String.IsNullOrWhiteSpace(s)) Then
                    .InformationString = Nothing
                End If

                ' Editability is only computed for items with a non-zero sequence base; otherwise
                ' IsEditableByRemoteUser keeps whatever value it already had.
                If .ItemSequence.SequenceBase <> 0 Then
                    Select Case connectionMode
                        Case SanitiseLogItemConnModeEnum.OnAirStudioRemote
                            ' The on-air remote path passes user, database name and station
                            ' separately. With no log, the null-conditionals give Nothing for user
                            ' and database and the station falls back to 0.
                            .IsEditableByRemoteUser = GaldeLio.MyriadPlayoutCore6.PlayoutCoreShared.IsLogItemEditable(item, myriadLog?.MyriadDatabase?.CurrentUser, myriadLog?.MyriadDatabase?.DatabaseName, If(myriadLog Is Nothing, 0, myriadLog.StationId), True, True)
                        Case Else
                            .IsEditableByRemoteUser = GaldeLio.MyriadPlayoutCore6.PlayoutCoreShared.IsLogItemEditable(item, myriadLog)
                    End Select

                End If
            End With

            ' Local-file media loses its folder whatever its content type, which reaches types the
            ' content-type switch in SanitiseMediaItem leaves alone.
            If item?.MediaItem IsNot Nothing AndAlso item.MediaItem.ContentExists = ContentExistsEnum.LocalFile Then
                item.MediaItem.MediaLocation = IO.Path.GetFileName(item.MediaItem.MediaLocation)
            End If
        End If

    End Sub

#End Region

#Region "Task Manager Events"
    ' All tasks such as saving logs etc...

    Private Sub _taskManager_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _TaskManager.PropertyChanged
    End Sub

    ''' <summary>
    ''' _tasks receives e.Task on the dispatcher thread through a blocking Invoke, while the
    ''' broadcast and console loops walk e.Tasks.
    ''' </summary>
    Private Sub _taskManager_TaskAdded(sender As Object, e As MyriadTaskEventArgs) Handles _TaskManager.TaskAdded
        Dim t = CType(Sub()
                          _tasks.Add(e.Task)
                      End Sub,
                      System.Action)
        Dispatcher.Invoke(t)

        Try
            ' Broadcast failures are swallowed so the console lines below are still written.
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                For Each myTask In e.Tasks
                    Dim callbackId = myTask.CallbackId
                    ' The group name is "U:" plus the upper-cased creator login, for example
                    ' "editor" becomes "U:EDITOR". A Nothing login yields just "U:", because VB
                    ' concatenates Nothing as empty.
                    hubContext.Clients?.Group("U:" + myTask.CreatorLoginName?.ToUpper).TaskAdded(myTask, callbackId)
                Next
            End If
        Catch ex As Exception
        End Try

        For Each myTask In e.Tasks
            Console.WriteLine(TaskResources.TaskmanagerTaskAdded01Text, myTask.Title, myTask.Summary)
        Next
    End Sub

    ''' <summary>
    ''' Mirrors TaskAdded: only e.Task leaves _tasks, and clients are sent the task GUID rather than
    ''' the task.
    ''' </summary>
    Private Sub _taskManager_TasksRemoved(sender As Object, e As MyriadTaskEventArgs) Handles _TaskManager.TasksRemoved
        Dim t = CType(Sub()
                          _tasks.Remove(e.Task)
                      End Sub,
                      System.Action)
        Dispatcher.Invoke(t)

        Try
            Dim hubContext = GlobalHost.ConnectionManager.GetHubContext(Of ConnectionSr, ICallbackSr)()
            If hubContext IsNot Nothing Then
                For Each myTask In e.Tasks
                    Dim callbackId = myTask.CallbackId
                    hubContext.Clients?.Group("U:" + myTask.CreatorLoginName?.ToUpper).TaskRemoved(myTask.TaskGuid, callbackId)
                Next
            End If
        Catch ex As Exception
        End Try

        For Each myTask In e.Tasks
            Console.WriteLine(TaskResources.TaskmanagerTaskRemoved01Text, myTask.Title, myTask.Summary)
        Next

    End Sub
#End Region

#Region "Internal Classes"

    ''' <summary>
    ''' ReadOnly fixes the dictionary reference only; keys and dates can still be added and removed.
    ''' </summary>
    Friend Class UserReconnectKeySet
        Public ReadOnly ReconnectKeys As New Dictionary(Of String, Date)
    End Class

#End Region

#Region "Housekeeping Tasks"
    Private Sub _HouseKeepingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _HouseKeepingTimer.Elapsed
        ' The cache is checked on the first tick and then at most once an hour. Files are judged
        ' against a 24-hour window and the configured byte limit.
        If Not _LastCacheCheckedUtc.HasValue OrElse Date.UtcNow > _LastCacheCheckedUtc.Value.AddHours(1) Then
            _LastCacheCheckedUtc = Date.UtcNow
            Try
                RESFileCache.CheckCacheSize(RESSettings.MaxCacheSizeBytes, TimeSpan.FromHours(24))
            Catch ex As Exception
                ' Silently ignore, as it'll try again later,
                ' and doesn't really impact workings of RES apart from potentially being too big.
            End Try
        End If

        ' Whether a stopwatch exists decides the reason tag: no stopwatch means this is the first
        ' send.
        Dim firstRun As Boolean = _TimeSinceLastStatisticsStopwatch Is Nothing
        If _TimeSinceLastStatisticsStopwatch Is Nothing OrElse _TimeSinceLastStatisticsStopwatch.Elapsed > STATS_INTERVAL Then
            Dim sharedProps = New Dictionary(Of String, String)
            If firstRun Then
                sharedProps.Add("reason", "firstRun")
            Else
                sharedProps.Add("reason", "periodic")
            End If
            SendApplicationMetricsStatistics(sharedProps)
        End If

        ' Re-arms the timer after the work is done; the null-conditional tolerates a timer that
        ' has already been cleared.
        _HouseKeepingTimer?.Start()
    End Sub

    Private Sub SendApplicationMetricsStatistics(sharedProps As Dictionary(Of String, String))
        ' Ensures we don't work again while we're here
        If _SendStatsInProgress Then Return
        ' The flag makes an overlapping call return at once instead of sending twice.
        _SendStatsInProgress = True
        Try
            ' The stopwatch is paused while sending and restarted in Finally, so the next interval
            ' counts from the end of this send.
            If _TimeSinceLastStatisticsStopwatch IsNot Nothing Then
                _TimeSinceLastStatisticsStopwatch.Stop()
            End If

            Dim MetricsCustomProps As Dictionary(Of String, String)
            MetricsCustomProps = New Dictionary(Of String, String)(sharedProps)
            Dim metricsCustomDoubleProps As New Dictionary(Of String, Double)

            ' Send database statistics once a day
            If Me.InternalMyriadDatabase?.DatabaseSettings IsNot Nothing Then
                With Me.InternalMyriadDatabase
                    Dim DatabaseLastSentMetricsDate = .DatabaseSettings.LastSettingsSummarisedUtc
                    ' Compares UTC calendar dates only: a last summary at 23:50 on one day and a
                    ' check at 00:10 the next day triggers a send.
                    If Date.UtcNow.Date > DatabaseLastSentMetricsDate.Date Then
                        .SendDatabaseStatisticsAsync(MetricsCustomProps, True)
                        If My.Application.DirectoryDatabase IsNot Nothing Then
                            With My.Application.DirectoryDatabase
                                ' The directory database gets its own copy of sharedProps, so it
                                ' does not share entries with MetricsCustomProps.
                                .SendDatabaseStatisticsAsync(New Dictionary(Of String, String)(sharedProps), True)
                                .SendMetrics(True, sharedProps)
                            End With
                        End If
                    End If
                End With
            End If

            Using proc As Process = Process.GetCurrentProcess()
                ' VB "/" is floating-point division, so 1536 bytes is reported as "1.5" rather
                ' than a whole number.
                MetricsCustomProps("WorkingSetKB") = (proc.WorkingSet64 / 1024).ToString
                MetricsCustomProps("PagedMemorySizeKB") = (proc.PagedMemorySize64 / 1024).ToString()
                MetricsCustomProps("ThreadCount") = proc.Threads().Count.ToString()
            End Using
            My.Application.AppMetrics.TrackEvent("App.Statistics", MetricsCustomProps, metricsCustomDoubleProps)

            ' Send settings statistics every time for tracking (as Kusto data is short-lived).
            Dim SettingsCustomProps = New Dictionary(Of String, String)(sharedProps)
            My.Application.SharedSettings.FillMetricsStatistics(SettingsCustomProps)
            My.Application.AppMetrics.TrackEvent("App.Settings", SettingsCustomProps, Nothing)

        Catch ex As Exception
            ' Ignored here; statistics are sent again on a later interval.
        Finally
            ' On the first run the stopwatch is created here, even if the send failed, which is
            ' what makes later runs "periodic".
            If _TimeSinceLastStatisticsStopwatch Is Nothing Then
                _TimeSinceLastStatisticsStopwatch = Stopwatch.StartNew()
            Else
                _TimeSinceLastStatisticsStopwatch.Restart()
            End If

            _SendStatsInProgress = False
        End Try

    End Sub
#End Region

#Region "User Token Change Handler"

    Private Sub _UserTokenSqlNotifier_NotificationTriggered(sender As SqlNotification, e As Data.SqlClient.SqlNotificationEventArgs) Handles _UserTokenSqlNotifier.NotificationTriggered
        ' Any change to the watched token rows drops all cached validation results, so tokens are
        ' validated afresh on next use.
        MyriadDatabaseCore6.Connections.AuthorizedOpenApiConnections.PurgeValidatedUserInfoCache()
        ' Re-arms the notifier with the same 1250 delay used at setup, so later changes keep being
        ' noticed.
        _UserTokenSqlNotifier.StartNotificationDelayed(1250)
    End Sub

    Private Sub SetupUserTokenSqlNotifier()
        Try
            Dim resDatabase As DirectoryDatabase = My.Application.DirectoryDatabase
            ' Appends "Initial Catalog=…;" directly, so the stored connection string must already
            ' end with a separator.
            Dim sqlNotifier As New SqlNotification("ResUserSecurityTokens", resDatabase.SqlConnectionSettings.ConnectionString + "Initial Catalog=" + resDatabase.DatabaseName + ";", True)

            Dim parameters = New List(Of SqlNotification.NotificationParameter)
            ' Must not have name in table in name
            Dim MainQueryText = "SELECT [UserSecurityTokens].[TokenMD5],[UserSecurityTokens].[Status] FROM dbo.UserSecurityTokens WHERE  [UserSecurityTokens].[Reference]>0;"
            sqlNotifier.SetupNotification(MainQueryText, parameters, False)
            sqlNotifier.StartNotificationDelayed(1250)
            ' The field is set only after setup succeeds; on failure it stays as it was and no
            ' purge events arrive.
            _UserTokenSqlNotifier = sqlNotifier
        Catch ex As Exception
            ' If it fails then the initial cache will be invalid.
            Console.WriteLine(ex.ToString())
        End Try
    End Sub
#End Region

End Class
