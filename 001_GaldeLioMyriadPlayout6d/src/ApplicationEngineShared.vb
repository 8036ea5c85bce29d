' Holds application-wide plumbing for the WPF Application class. It owns the hardware manager and
' media engine, forwards their events to the shared web service host and to the hardware line
' processing, and exposes properties that raise PropertyChanged when they change.
' LoadHardwareManager creates the hardware manager once and restarts it with a client description
' built from the machine, assembly, database and settings identifiers.
' SendApplicationMetricsStatistics gathers station, licence, process and settings figures into
' dictionaries copied from the caller's shared properties, and asks each subsystem to send its own
' metrics. The licence manager handlers work through the UI dispatcher to warn about expiry or to
' close the application when an evaluation run expires.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports GaldeLio.BREncoder10
Imports GaldeLio.BREncoder1Core
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Connections.MyriadDatabase
Imports GaldeLio.MyriadCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadCore6.PlaylistModel
Imports GaldeLio.MyriadCore6.PlaylistModel.BaseItems
Imports GaldeLio.MyriadCore6.PlaylistModel.StreamItems
Imports GaldeLio.MyriadCore6.PlayoutSettings.HardwareSettings
Imports GaldeLio.MyriadCore6.PresenterCueDataInterfaces
Imports GaldeLio.MyriadCore6.QaeInterfaces
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Other
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadDatabase
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback, INotifyPropertyChanged


#Region "Private Member Variables"

    ''' <summary>
    ''' Declared WithEvents so the LineEvent and OtherDeviceLineEvent handlers below follow
    ''' whichever instance the property assigns, detaching from the old one.
    ''' </summary>
    Private WithEvents _HardwareManager As HardwareManager

    Private _SharedWebServiceHost As Connections.WebServiceHost

    ''' <summary>
    ''' Declared WithEvents so the connection and configuration handlers below follow whichever
    ''' engine is assigned.
    ''' </summary>
    Private WithEvents _MediaEngine As MediaEngine

    Private _EngineType As MediaEngine.PlayerTypeEnum

    Private _Favourites As FavouritesModel

    ''' <summary>
    ''' Passed as the last argument to StartHardwareManagerAsync in LoadHardwareManager.
    ''' </summary>
    Friend CmdLineSilent As Boolean

    Friend AppMetrics As Metrics

    Private _SharedSettings As SharedSettings

    ''' <summary>
    ''' Reported as the LoginCount property of the App.Statistics event.
    ''' </summary>
    Private LoginCount As Long

#End Region

    Friend Property HardwareManager As HardwareManager
        Get
            Return _HardwareManager
        End Get
        Set(value As HardwareManager)
            ' The value is assigned and PropertyChanged raised only when no manager is stored or
            ' the new value differs by Equals, so assigning the same instance again raises
            ' nothing.
            If _HardwareManager Is Nothing OrElse Not _HardwareManager.Equals(value) Then
                _HardwareManager = value
                NotifyPropertyChanged("HardwareManager")
            End If
        End Set
    End Property

    Private Sub _HardwareManager_LineEvent(sender As HardwareManager, lineAssignment As HardwareManagerBase.LineAssignment, ev As HardCoreClient6.HardwareEvent) Handles _HardwareManager.LineEvent
        ' Forwards the assignment, its on/off state and the assignment's own HasClearAction flag,
        ' with the line index converted to text as the source reference.
        ProcessHwLineAssignmentEventAsync(lineAssignment.Assignment, ev.IsOn, lineAssignment.Assignment.HasClearAction, CStr(lineAssignment.Address.LineIndex))
    End Sub

    Private Sub _HardwareManager_OtherDeviceLineEvent(sender As HardwareManagerBase, e As HardwareManagerBase.OtherDeviceLineEventArgs) Handles _HardwareManager.OtherDeviceLineEvent
        ' Lines on other devices always pass True as the third argument, whereas the local-line
        ' handler takes it from the assignment.
        ProcessHwLineAssignmentEventAsync(e.Assignment, e.IsOn, True, e.SourceReference)
    End Sub

    ''' <summary>
    ''' Makes sure a hardware manager exists, stops it if it is running, then starts it again with
    ''' the current device connections and line assignments from PlayoutSettings, so each call
    ''' restarts it with the current settings.
    ''' </summary>
    Public Sub LoadHardwareManager()
        ___BRDebug.EnterMethod2(DebugMode.Hardware, "")

        ' The media engine and notification manager are set only when the manager is first
        ' created; with no database the null-conditional leaves NotificationManager as Nothing.
        If HardwareManager Is Nothing Then
            HardwareManager = New HardwareManager With {
                .MediaEngine = MediaEngine,
                .NotificationManager = MyriadDatabase?.NotificationManager
            }
        End If

        ' Stopped first so that the start below never runs on a manager that is already running.
        If HardwareManager.IsRunning Then
            ___BRDebug.Append("Calling StopHardwareManager", DebugMode.Hardware, DebugIndent.None)
            HardwareManager.StopHardwareManager()
        End If

        With PlayoutSettings
            ___BRDebug.Append("Calling StartHardwareManager", DebugMode.Hardware, DebugIndent.None)
            ' Builds text like "<machine> - <assembly> v<version> (<database name>) [<settings
            ' guid>]"; the bracketed database part is left out when no database is open.
            Dim clientDescription As New StringBuilder(Environment.MachineName)
            clientDescription.Append(String.Format(" - {0} v{1}", My.Application.Info.AssemblyName, My.Application.Info.Version.ToString))
            If My.Application.MyriadDatabase IsNot Nothing Then
                clientDescription.Append(String.Format(" ({0})", My.Application.MyriadDatabase.DatabaseDescription.DBName))
            End If
            clientDescription.Append(String.Format(" [{0}]", My.Application.PlayoutSettings.Guid.ToString))
            ' The start is not awaited, so the Success logged below marks that the start was
            ' requested, not that it finished.
            HardwareManager.StartHardwareManagerAsync(.HardwareDeviceConnections, .HardwareLineAssignments, clientDescription.ToString, CmdLineSilent)
        End With

        ___BRDebug.ExitMethod2(DebugMode.Hardware, "Success")
    End Sub

    Friend Property SharedWebServiceHost As Connections.WebServiceHost
        Get
            Return _SharedWebServiceHost
        End Get
        Set(value As Connections.WebServiceHost)
            _SharedWebServiceHost = value
        End Set
    End Property

    Public Property MediaEngine As MediaEngine
        Get
            Return _MediaEngine
        End Get
        Private Set(value As MediaEngine)
            ' Assigns only when the engine differs; unlike the other setters it raises no
            ' PropertyChanged, and its Private setter limits replacement to this class.
            If _MediaEngine Is Nothing OrElse Not _MediaEngine.Equals(value) Then
                _MediaEngine = value
            End If
        End Set
    End Property

    Public Property EngineType As MediaEngine.PlayerTypeEnum
        Get
            Return _EngineType
        End Get
        Set(value As MediaEngine.PlayerTypeEnum)
            ' Compares enum values, so PropertyChanged fires only on a real change of player type.
            If Not _EngineType.Equals(value) Then
                _EngineType = value
                NotifyPropertyChanged("EngineType")
            End If
        End Set
    End Property

    Private Sub _MediaEngine_EngineConnectedEvent(engine As MediaEngine, playerType As MediaEngine.PlayerTypeEnum) Handles _MediaEngine.EngineConnectedEvent
        ' SharedWebServiceHost must already be set when an engine connects, because it is
        ' dereferenced here without a null check.
        My.Application.SharedWebServiceHost.UpdateMediaEngineHostCache(-1, engine)
    End Sub

    Private Sub _MediaEngine_EngineMediaPlayersConfigurationUpdatedEvent(sender As MediaEngine, e As EventArgs) Handles _MediaEngine.EngineMediaPlayersConfigurationUpdatedEvent
        My.Application.SharedWebServiceHost.SendMediaPlayersConfigurationUpdated(-1)
    End Sub

    ''' <summary>
    ''' Ignores the event arguments and hands the sending engine to WritePlayLogsToDatabaseAsync
    ''' without awaiting it.
    ''' </summary>
    Private Sub NewPlayLogsAvailableEvent(sender As MediaEngine, playLogsEventArgs As MediaEngine.NewPlayLogsAvailableEventArgs)
        WritePlayLogsToDatabaseAsync(sender)
    End Sub

    Public Property Favourites As FavouritesModel
        Get
            Return _Favourites
        End Get
        Set(value As FavouritesModel)
            _Favourites = value
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged on the thread that called the setter.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property SharedSettings As SharedSettings
        Get
            Return _SharedSettings
        End Get
        Set(value As SharedSettings)
            _SharedSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Splash progress is only written to the console.
    ''' </summary>
    Friend Sub SetMainSplashAction(action As String)
        Console.WriteLine(action)
    End Sub


    ''' <summary>
    ''' Stopped at the start of each statistics run and restarted, or created on the first run, at
    ''' its end, so it measures the time between runs.
    ''' </summary>
    Private _TimeSinceLastStatisticsStopwatch As System.Diagnostics.Stopwatch

    Private WithEvents _AppTimer As Timers.Timer

    ''' <summary>
    ''' Re-entrancy flag: a call made while a run is in progress returns at once without sending
    ''' anything.
    ''' </summary>
    Private _SendStatsInProgress As Boolean

    ''' <summary>
    ''' Each call sends one App.Statistics event and one App.Settings event, and asks the database,
    ''' stations, media engine and hardware manager to send their own metrics, each starting from
    ''' the caller's shared properties.
    ''' </summary>
    Private Sub SendApplicationMetricsStatistics(sharedProps As Dictionary(Of String, String))
        If Not _SendStatsInProgress Then
            _SendStatsInProgress = True
            Try
                If _TimeSinceLastStatisticsStopwatch IsNot Nothing Then _TimeSinceLastStatisticsStopwatch.Stop()

                ' Copied so that the keys added for this event are not added to sharedProps, which
                ' is passed on to the other senders below.
                Dim slProps As Dictionary(Of String, String) = New Dictionary(Of String, String)(sharedProps)
                ' Numeric copies of the on-air counts, sent as the event's measurement values.
                Dim sldProps As Dictionary(Of String, Double) = New Dictionary(Of String, Double)

                '
                ' Add database stats
                '
                If MyriadDatabase IsNot Nothing Then
                    ' Only set while a database is open, whereas openStationsCount below is always
                    ' set from the same count.
                    slProps("numberOpenStations") = My.Application.ActiveStations.Count.ToString

                    If LicenseManager IsNot Nothing Then
                        If LicenseManager.IsEvaluationLicense Then
                            slProps("licenseType") = "evaluation"
                        Else
                            slProps("licenseType") = My.Application.AllowedFeatures.LicenseType.ToString
                        End If
                    Else
                        slProps("licenseType") = "none"
                    End If


                    ' The daily database and station summaries below are sent only while
                    ' AzureStorage reports that it is not connected.
                    If Not AzureMethods.AzureStorage.IsConnected Then
                        If MyriadDatabase?.DatabaseSettings IsNot Nothing Then
                            With MyriadDatabase
                                Dim lastDatabaseSettingsSummarisedDate = .DatabaseSettings.LastSettingsSummarisedUtc
                                ' Compares calendar dates in UTC: last summarised at 23:50
                                ' yesterday and now 00:10 today sends again, while two runs on the
                                ' same UTC date compare equal and send nothing.
                                If Date.UtcNow.Date > lastDatabaseSettingsSummarisedDate.Date Then
                                    .SendDatabaseStatisticsAsync(sharedProps, True)

                                    If DirectoryDatabase IsNot Nothing Then
                                        With DirectoryDatabase
                                            ' The directory database receives its own copy of the
                                            ' shared properties for its statistics call.
                                            .SendDatabaseStatisticsAsync(New Dictionary(Of String, String)(sharedProps), True)
                                            .SendMetrics(True, sharedProps)
                                        End With
                                    End If
                                End If

                                Dim lastStationSettingsSummarisedDate = .DatabaseSettings.LastStationSettingsSummarisedUtc
                                If Date.UtcNow.Date > lastStationSettingsSummarisedDate.Date Then
                                    'Send station info for each station
                                    For Each si In ActiveStations.Values.ToList
                                        '
                                        ' Send metrics about properties of the station
                                        '
                                        If si?.MyriadLog?.StationSettings IsNot Nothing Then
                                            si.MyriadLog.StationSettings.SendStationSettingsMetrics(sharedProps)
                                        End If

                                        ' Station statistics are sent for every station, including
                                        ' those whose settings metrics were skipped above.
                                        .SendStationStatisticsAsync(si.StationInfo.StationId, sharedProps, True)
                                    Next

                                    ' Stamped after the loop, so the station summary repeats no
                                    ' more than once per UTC day once all stations have been sent.
                                    .DatabaseSettings.SetLastStationSettingsSummarisedDate()
                                End If
                            End With
                        End If
                    End If
                End If
                With My.Application.ActiveStations
                    slProps("openStationsCount") = .Count.ToString
                    ' Counts by station type; with two playout stations and one split player open,
                    ' openStationsCount is "3" and this value is "2".
                    slProps("openPlayoutStationsCount") = .Values.Where(Function(v) v.StationInfo.StationType = StationInfo.StationTypeEnum.Playout).Count.ToString
                    ' A playout station counts as on air only when it has an OnAir object that is
                    ' the controller; the count goes to both dictionaries and to the
                    ' App.OnAirPlayoutCount metric.
                    Dim onAirPlayoutStations = .Values.Where(Function(v) v.StationInfo.StationType = StationInfo.StationTypeEnum.Playout AndAlso v.OnAir IsNot Nothing AndAlso v.OnAir.IsController).Count
                    slProps("openOnAirPlayoutStationsCount") = onAirPlayoutStations.ToString
                    sldProps("openOnAirPlayoutStationsCount") = onAirPlayoutStations

                    slProps("openSplitPlayerStationsCount") = .Values.Where(Function(v) v.StationInfo.StationType = StationInfo.StationTypeEnum.SplitPlayer).Count.ToString
                    ' Split players count as on air only when their SplitManager has an
                    ' OnAirControl that is the controller.
                    Dim onAirSplitStations = .Values.Where(Function(v) v.StationInfo.StationType = StationInfo.StationTypeEnum.SplitPlayer AndAlso v.SplitManager?.OnAirControl IsNot Nothing AndAlso v.SplitManager.OnAirControl.IsController).Count
                    slProps("openOnAirSplitPlayerStationsCount") = onAirSplitStations.ToString
                    sldProps("openOnAirSplitPlayerStationsCount") = onAirSplitStations

                    AppMetrics.TrackMetric("App.OnAirPlayoutCount", onAirPlayoutStations, Nothing)
                    AppMetrics.TrackMetric("App.OnAirSplitPlayerCount", onAirSplitStations, Nothing)

                    ' The status fields describe only the first station in ActiveStations'
                    ' enumeration order, and only its first encoder and first Ocps entry; with no
                    ' stations none of these keys are added.
                    If .Count > 0 Then
                        With My.Application.ActiveStations.Values.First
                            If .OnAir IsNot Nothing Then
                                With .OnAir
                                    slProps("onAirControlStatus") = .Status.ToString
                                End With
                            Else
                                slProps("onAirControlStatus") = "notAvailable"
                            End If

                            If .Encoders.Count > 0 Then
                                With .Encoders.First
                                    slProps("encoderConnectionStatus") = .ConnectionStatus.ToString
                                End With
                            End If

                            If .Ocps.Count > 0 Then
                                With .Ocps.First
                                    slProps("ocpConnectionStatus") = .OcpConnectionStatus.ToString
                                End With
                            End If

                            If .SplitManager IsNot Nothing Then
                                With .SplitManager
                                    slProps("splitManagerConnectionStatus") = .ConnectionStatus.ToString
                                End With
                            Else
                                slProps("splitManagerConnectionStatus") = "notAvailable"
                            End If

                            If .Qae IsNot Nothing Then
                                With .Qae
                                    slProps("qaeMode") = .QaeState.Mode.ToString
                                    slProps("qaeIsRunning") = .QaeState.IsRunning.ToString

                                    ' The Qae also sends its own metrics, using the unmodified
                                    ' shared properties.
                                    .SendMetrics(True, sharedProps)
                                End With
                            Else
                                slProps("qaeMode") = "notAvailable"
                                slProps("qaeIsRunning") = "notAvailable"
                            End If
                        End With
                    End If
                End With

                '
                ' Application metrics - memory usage - PagedMemorySize64, WorkingSet64, thread count
                '
                Using MyProcess As Process = Process.GetCurrentProcess
                    ' Dividing by 1024 gives a Double, so the text can carry decimals: 1,536,000
                    ' bytes gives "1500", and 1,000 bytes gives "0.9765625".
                    slProps("WorkingSetKB") = (MyProcess.WorkingSet64 / 1024).ToString
                    slProps("PagedMemorySizeKB") = (MyProcess.PagedMemorySize64 / 1024).ToString
                    slProps("ThreadCount") = MyProcess.Threads.Count.ToString
                End Using
                '
                ' LoginCount
                '
                slProps("LoginCount") = LoginCount.ToString

                '
                ' smxMode
                '
                slProps("smxMode") = CInt(SmoothStream6.AudioPlayer.SMXVersion).ToString

                '
                ' Theme
                '
                slProps("Theme") = (CType(Common6.UI.TelerikMethods.Current.Theme, Integer).ToString)

                ' Sent once all status fields are collected; the settings event below is separate
                ' and starts from a fresh copy of sharedProps.
                AppMetrics.TrackEvent("App.Statistics", slProps, sldProps)

#Region "App.Settings"
                '
                ' Add settings
                '
                Dim AppSettingsProps As New Dictionary(Of String, String)(sharedProps)
                ' PlayoutSettings and SharedSettings both fill the same dictionary, and
                ' SharedSettings is dereferenced without a null check, so it must be set before
                ' statistics are sent.
                PlayoutSettings.FillMetricsStatistics(AppSettingsProps)
                SharedSettings.FillMetricsStatistics(AppSettingsProps)
                Me.AppMetrics.TrackEvent("App.Settings", AppSettingsProps, Nothing)
#End Region

                '
                ' Media Engine
                '
                _MediaEngine?.SendMetricsStatistics(sharedProps)
                ' Both media engine calls are skipped when no engine exists.
                _MediaEngine?.SendMetrics(True, sharedProps)

                '
                ' HardwareManager
                '
                HardwareManager?.SendMetricsStatistics(sharedProps)

                ' Reached only when everything above succeeded; after an exception the stopwatch
                ' stays stopped until a later run completes.
                If _TimeSinceLastStatisticsStopwatch Is Nothing Then
                    _TimeSinceLastStatisticsStopwatch = System.Diagnostics.Stopwatch.StartNew
                Else
                    _TimeSinceLastStatisticsStopwatch.Restart()
                End If

            Finally
                ' Cleared in Finally so that an exception cannot leave the flag set and block
                ' every later run.
                _SendStatsInProgress = False
            End Try
        End If
    End Sub

    Private _ExitInProgress As Boolean
    ''' <summary>
    ''' Set just before shutdown when an evaluation run expires; PropertyChanged fires only on an
    ''' actual change.
    ''' </summary>
    Public Property ExitInProgress() As Boolean
        Get
            Return _ExitInProgress
        End Get
        Friend Set(value As Boolean)
            If Not _ExitInProgress.Equals(value) Then
                _ExitInProgress = value
                NotifyPropertyChanged("ExitInProgress")
            End If
        End Set
    End Property

    Private Sub _LicenseManager_BackgroundReauthenticationFailed(licenseProvider As Licensing6.AuthenticatedLicenseProvider, e As Licensing6.BackgroundReauthenticationFailedEventArgs) Handles _LicenseManager.BackgroundReauthenticationFailed
        ' Checks that a dispatcher exists and has not begun shutting down before queueing work on
        ' it.
        If Application.Current.Dispatcher IsNot Nothing _
        AndAlso Not Application.Current.Dispatcher.HasShutdownStarted Then
            Application.Current.Dispatcher.InvokeAsync(
            Sub()
            End Sub)
        End If
    End Sub

    Private Sub _LicenseManager_EvaluationLicenseRunExpired(sender As Licensing6.LicenseManager, e As Licensing6.LicenseManager.EvaluationLicenseRunExpiredParams) Handles _LicenseManager.EvaluationLicenseRunExpired
        ' The same dispatcher guard; the null-conditional also covers the case where there is no
        ' current Application.
        If Application.Current?.Dispatcher IsNot Nothing AndAlso Not Application.Current.Dispatcher.HasShutdownStarted Then
            Application.Current.Dispatcher.InvokeAsync(
            Sub()
                ' Runs on the UI thread: the message box blocks until it is acknowledged, then
                ' ExitInProgress is set before Shutdown, so anything that checks it during
                ' shutdown sees True.
                Dim msg As StringBuilder = New StringBuilder(String.Format(Localisation.My.Resources.GeneralResources.YourEvaluationTimeHasExpired0WillNowCloseText, My.Application.Info.ProductName))
                MessageBox.Show(msg.ToString, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                My.Application.ExitInProgress = True
                Application.Current.Shutdown()
            End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Picks a message and icon from the whole days remaining, triggers a notification when fewer
    ''' than 8 days remain, and only then queues work on the UI dispatcher.
    ''' </summary>
    Private Sub _LicenseManager_LicenseExpiryPeriodicUpdate(sender As Object, e As Licensing6.LicenseManager.LicenseExpiryPeriodicUpdateEventArgs) Handles _LicenseManager.LicenseExpiryPeriodicUpdate
        If e IsNot Nothing Then
            Select Case e.LicenseType
                ' Site licences produce neither a message nor a notification.
                Case Licensing6.LicenseTypeEnum.SiteLicense

                Case Else
                    Dim MsgBoxText As String = Nothing
                    Dim MsgBoxIcon As MessageBoxImage = MessageBoxImage.Warning
                    ' Floors the remaining time to whole days: 6.7 days gives 6, 1.9 days gives 1,
                    ' and an expiry already passed gives a negative number, which falls into the
                    ' first case.
                    Dim TotalDaysNum As Integer = CInt(Math.Floor(e.TimeLeft.TotalDays))
                    ' Bands: under 2 days gives the imminent-expiry warning, 2 to 7 days a warning
                    ' with the day count, 8 to 14 days an informational notice, and 15 or more no
                    ' text.
                    Select Case TotalDaysNum
                        Case Is < 2
                            MsgBoxText = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.LicenseRenewFailedExpiryImminentWarningText, vbLf, Localisation.My.Resources.GeneralResources.ContactSysAdminText)
                            MsgBoxIcon = MessageBoxImage.Exclamation
                        Case < 8
                            MsgBoxText = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.LicenseRenewFailedExpiryNextValueDaysWarningText, New Object() {TotalDaysNum, vbLf, Localisation.My.Resources.GeneralResources.ContactSysAdminText})
                            MsgBoxIcon = MessageBoxImage.Exclamation
                        Case Else
                            If TotalDaysNum < 15 Then
                                MsgBoxText = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.YourCurrentLicenseWillExpireWithinNext0DaysMyriadWillContinueToTryRenewInBackgroundText, TotalDaysNum, vbLf, Localisation.My.Resources.GeneralResources.PleaseContactYourSystemAdministratorOrGaldeLioForMoreInformationText)
                                MsgBoxIcon = MessageBoxImage.Information
                            End If
                    End Select

                    ' Separate from the bands above: any value under 8, negative ones included,
                    ' raises a LicenseExpiryUpdate notification whose long text is the warning
                    ' followed by the sending machine's name.
                    Select Case TotalDaysNum
                        Case < 8
                            Dim nParams = Notifications.Manager.GetNotificationParams(Notifications.NotificationTypeEnum.LicenseExpiryUpdate,
                                                                                      String.Format(Localisation.My.Resources.GeneralResources.ExpiresInLessThan0DaysText, TotalDaysNum))
                            nParams.LongText = $"{MsgBoxText}{Environment.NewLine}{Environment.NewLine} {String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.SentFrom0Text, Environment.MachineName)}"
                            ' Not awaited; when there is no database or notification manager,
                            ' nothing is sent.
                            MyriadDatabase?.NotificationManager?.TriggerNotificationAsync(Notifications.NotificationTypeEnum.LicenseExpiryUpdate, Nothing, nParams)
                    End Select


                    ' True only when one of the bands above set a message text.
                    If MsgBoxText > "" Then
                        Dispatcher.InvokeAsync(Sub()
                                               End Sub)
                    End If
            End Select
        End If
    End Sub

End Class
