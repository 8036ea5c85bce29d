Option Explicit On
Option Strict On

Imports System.Drawing

Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Threading


Imports GaldeLio.Common6
Imports GaldeLio.Common6.Helpers
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.DependencyProperties
Imports GaldeLio.Common6.UI.Discovery
Imports GaldeLio.Common6.UI.TimedDialogs
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.SearchConditions
Imports GaldeLio.HardCore.Client6
Imports GaldeLio.HardCore.Client6.Commands
Imports GaldeLio.Licensing6
Imports GaldeLio.Licensing6.UI
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Types
Imports GaldeLio.MyriadCore6.Consumer
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadCoreGrpc6.Generic
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Audio
Imports GaldeLio.MyriadDatabaseCore6.Debug
Imports GaldeLio.MyriadDatabaseCore6.DatabaseRepositioryCrud
Imports GaldeLio.MyriadDatabaseCore6.ScheduleItems
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Interfaces
Imports GaldeLio.MyriadPlayoutCore6.Protocols
Imports GaldeLio.MyriadPlayout6d.HardwareLayouts
Imports GaldeLio.MyriadPlayout6d.My
Imports GaldeLio.MyriadPlayout6d.Windows
Imports GaldeLio.SmoothStream6
Imports Prism.Events
Imports Prism.Mvvm
Imports Prism.Regions
Imports Grpc.Core

Partial Class Application
    Inherits System.Windows.Application

#Region "Housekeeping and Timer"


    ''' <summary>
    ''' Process recurring timer tick
    ''' </summary>
    Private Async Sub _AppTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _AppTimer.Elapsed

        'Used to log app-performance metrics
        If _TimeSinceLastStatisticsStopwatch Is Nothing OrElse _TimeSinceLastStatisticsStopwatch.Elapsed > STATS_INTERVAL Then
            ' The reason is "firstRun" only while the stopwatch is still Nothing.
            Dim firstRun As Boolean = _TimeSinceLastStatisticsStopwatch Is Nothing
            Dim m As New Dictionary(Of String, String)
            If firstRun Then
                m.Add("reason", "firstRun")
            Else
                m.Add("reason", "periodic")
            End If
            SendApplicationMetricsStatistics(m)
        End If

        'Check once daily for out-of-date debug-file cleanups
        If ___BRDebug.DebugEnabled _
           And (_LastDebugCleanupDateUtc = Date.MinValue Or _
           Date.UtcNow.Date > _LastDebugCleanupDateUtc) Then

            ' Waits until past minute 8 of the UTC hour. At 00:05 the cleanup is deferred to a
            ' later tick, and at 00:09 it runs.
            If Date.UtcNow.Minute > 8 Then
                ' The date is recorded before the cleanup starts, and the cleanup is not awaited.
                ' It therefore starts at most once per UTC day, even if it fails.
                _LastDebugCleanupDateUtc = Date.UtcNow.Date
                ___BRDebug.CleanupAsync()
            End If

        End If

        'Run directory-housekeeping once daily
        If DirectoryDatabase?.DirectorySettings IsNot Nothing Then
            If DirectoryDatabase.DirectorySettings.AutoRemoveLogEvents Then
                If _LastDirectoryHousekeepingDateUtc = Date.MinValue Or _
                   Date.UtcNow.Date > _LastDirectoryHousekeepingDateUtc Then
                    ' The gate is past minute 12 here, so on a tick at minutes 9 to 12 only the
                    ' debug cleanup can start.
                    If Date.UtcNow.Minute > 12 Then
                        ' Recorded before starting, so housekeeping starts at most once per UTC
                        ' day.
                        _LastDirectoryHousekeepingDateUtc = Date.UtcNow.Date
                        DirectoryDatabase.RunHouseKeepingAsync()
                    End If
                End If
            End If
        End If

        Try

            Dim tasks As New List(Of Task)
            ' ToList takes a snapshot, so stations added or removed while the ticks are awaited
            ' don't disturb the loop.
            For Each ai In ActiveStations.Values.ToList
                tasks.Add(ai.AppPeriodicTimerTickAsync)
            Next

            If tasks.Any Then
                Await Task.WhenAll(tasks)
            End If

        Catch ex As Exception
            'do nothing as this is a background timer tick
        End Try

        ' Restarted only after every station tick has been awaited, so the next interval counts
        ' from the end of this tick's work.
        _AppTimer.Start()

    End Sub

#End Region

#Region "Directory database interface"


    ''' <summary>
    ''' Async Sub, so callers cannot await this or catch its exceptions.
    ''' </summary>
    Public Async Sub AddEventToDirectoryAsync(eventItem As GaldeLio.Directory6.EventItem) Implements IAppCallback.AddEventToDirectoryAsync
        If DirectoryDatabase IsNot Nothing Then
            With eventItem
                ' A ContactReference of 0 counts as unset. It stays 0 when nobody is logged in.
                If .ContactReference = 0 And _CurrentUser IsNot Nothing Then
                    .ContactReference = _CurrentUser.Reference
                End If
            End With

            Await DirectoryDatabase.AddEventAsync(eventItem)
        End If
    End Sub

#End Region

#Region "Current user change processing"

    ''' <summary>
    ''' Called when the current-user changes, or a new user logs in. Will post updates to
    ''' viewmodel objects and re-load data as required.
    ''' </summary>
    Private Async Function ProcessCurrentUserChangeAsync(reason As LoginReasonEnum) As Task

        ' Favourites are not reloaded while the application is exiting.
        If Not My.Application.ExitInProgress AndAlso Favourites IsNot Nothing Then
            Favourites.CurrentUser = CurrentUser
            Await Favourites.LoadAllSetsAsync(My.Application.CmdLineSilent)
        End If

        If SharedWebServiceHost IsNot Nothing Then
            SharedWebServiceHost.CurrentUser = CurrentUser
        End If

        'Also tell all active-station infos to update themselves
        For Each st In ActiveStations.Values
            st.SetCurrentUser(CurrentUser)
        Next

    End Function

#End Region

#Region "Logout-process"

    ''' <summary>
    ''' Log-out the current user from the application
    ''' </summary>
    ''' <returns> </returns>
    Friend Async Function LogoutAsync(reason As LogoutReasonEnum, promptForLogin As Boolean) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Login, "")

        My.Application.AppMetrics.TrackEvent("Logout", Metrics.GetPropertiesFromPairsArray(
                                          "reason", reason.ToString), Nothing)

        ' Having no user counts as a successful logout.
        If My.Application.CurrentUser Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Login, "No user logged in")
            Return True
        End If

        'Tell the user-preferences class to save current preferences
        With My.Application.CurrentUser.Preferences
            ' Preferences must be saved before CurrentUser is cleared below, because they are
            ' reached through it.
            .SavePreferences(False) 'Updates this user's preferences in the database
            .SendPreferenceMetrics()
        End With


        'Process the logout
        My.Application.CurrentUser = Nothing

        'Propagate to all stations
        Await ProcessCurrentUserChangeAsync(LoginReasonEnum.PostLogout)

        If My.Application?.DirectoryDatabase IsNot Nothing Then
            Try
                ' A directory logout failure is swallowed so the local logout still completes.
                Await My.Application.DirectoryDatabase.LogoutAsync
            Catch
                'If there was an issue then don't damage the logout-process
            End Try
        End If

        'Suppress any app-level error messageboxes if we shut down
        My.Application.SuppressApplicationMessageBoxes = True

        ___BRDebug.ExitMethod2(DebugMode.Login, "")
        Return True

    End Function

#End Region

#Region "Shutdown related"

    ''' <summary>
    ''' Async Sub: the caller continues before the logs are stored.
    ''' </summary>
    Friend Shared Async Sub WritePlayLogsToDatabaseAsync(engine As MediaEngine)
        If My.Application?.MyriadDatabase Is Nothing Then Exit Sub
        If engine Is Nothing Then Exit Sub

        Dim gotLogs = engine.GetPlayLogs(True)

        'Only log to database if we've actually played something out
        If gotLogs Is Nothing OrElse gotLogs.Count = 0 Then Exit Sub

        'Attempt to get string describing hardware-line state (requires no hardware-lock)
        Dim hwState As String = Nothing
        If My.Application?.HardwareManager?.LineAssignments IsNot Nothing Then
            Try
                ' Builds address-state pairs, e.g. "3-1,5-2". Lines whose State equals the default
                ' are left out.
                hwState = String.Join(",",
                                      (From l In My.Application.HardwareManager.LineAssignments
                                      Where l.State <> Nothing
                                      Select l.Address.ToString() & "-" & CInt(l.State)).ToList
                                     )

            Catch ex As Exception
                'do nothing as this is a fallback
            End Try
        End If


        'Update all logs with current playout location id prior to storing! = this is ESSENTIAL for exports and lists.
        For Each lg In gotLogs
            ' Entries with zero played duration are never stored.
            If lg.PlayedDuration > TimeSpan.Zero Then 'only log lines that have actually played

                If My.Application.SharedSettings IsNot Nothing Then
                    lg.PlayedLocationId = My.Application.SharedSettings.LocationId
                End If
                ' Empty login name when no user is logged in.
                lg.MyriadLoginName = If(My.Application?.CurrentUser?.LoginName, "")

                lg.HardwareState = hwState

                'Update station-id
                If engine.StationId >= 0 Then
                    lg.StationId = engine.StationId
                Else
                    'Fallback - take the first station's ID
                    If My.Application?.ActiveStations?.Values?.FirstOrDefault IsNot Nothing Then
                        lg.StationId = My.Application.ActiveStations.Values.FirstOrDefault.StationInfo.StationId
                    End If
                End If

                'Also note whether the station was the on-air controller when played-out
                Try
                    Dim st As ActiveStationInfo = Nothing
                    ' A StationId not found among active stations is overwritten with -1,
                    ' including one taken from the fallback above.
                    If My.Application?.ActiveStations.TryGetValue(lg.StationId, st) Then
                        If st?.OnAir?.IsController Then
                            lg.OnAirMode = lg.OnAirMode Or PlayLogItem.OnAirModeFlags.Controller
                        End If

                        'If we have a split connection then mark the logs with an IVC call-ID
                        If st?.SplitManager IsNot Nothing AndAlso st?.SplitManager.IsConnected Then

                            Select Case st?.SplitManager.ConnectionType
                                Case ConnectionTypeEnum.Ivc
                                    ' An IVC split connection sets both the CodecStudio and
                                    ' SplitCallFlagMask bits.
                                    lg.OnAirMode = lg.OnAirMode Or (PlayLogItem.OnAirModeFlags.CodecStudio Or PlayLogItem.OnAirModeFlags.SplitCallFlagMask)
                            End Select

                        End If
                    Else
                        'set fallback value if ID cannot be found for any given reason
                        lg.StationId = -1
                    End If
                Catch ex As Exception
                End Try

                ' Each entry is stored separately and in order, so one failed write doesn't stop
                ' the remaining logs.
                Try
                    'Also add-on to the database here also
                    Await My.Application?.MyriadDatabase?.PlayLog?.AddPlayLogAsync(lg, My.Application.CmdLineSilent)
                Catch
                    'If this happens then have a failed attempt to log-to-database and just carry on
                End Try
            End If
        Next

    End Sub


#End Region

End Class
