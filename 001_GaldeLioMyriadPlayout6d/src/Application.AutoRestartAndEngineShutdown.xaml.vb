' Handles two parts of the application's lifecycle: bringing a playout station back on air after a
' restart, and tearing the engine down in a fixed order. The restart path picks a log sequence to
' resume from and hands it to the station's Qae through ChangeModeAsync. It then takes on-air
' control and sends a restart notification. Shutdown releases licensing, timers, web and messaging
' hosts and settings first, then logs out and closes stations, then the media engine, logging,
' hardware and database. Each step relies on objects that later steps set to Nothing.
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Base
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.ApplicationAttributes
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6.Core
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Commands
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.IQae
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.MediaDevices
Imports GaldeLio.MyriadPlayoutCore6.QnxtAudioEngine
Imports GaldeLio.SmoothStream6

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback
    Implements INotifyPropertyChanged

#Region "Methods"
    ''' <summary>
    ''' Returns False for a null or non-playout station, or when ChangeModeAsync fails. Returns True
    ''' once the mode change has been requested and the restart has been logged.
    ''' </summary>
    Private Async Function DoAutoRestartAsync(station As ActiveStationInfo, requestOnAirControl As Boolean) As Task(Of Boolean)

        If station Is Nothing OrElse station.StationInfo.StationType <> StationInfo.StationTypeEnum.Playout Then
            Return False
        End If

        ' Picks the playing player with a non-zero log reference and the most time left before its
        ' extro. For example, with 40 s and 90 s remaining, the 90 s player wins.
        Dim activeMediaPlayer = Me._MediaEngine.MediaPlayers.Players.Values _
            .OrderByDescending(Function(p) p.State.RemainingTimeToExtro) _
            .Where(Function(p) p.State.Status = MediaDevices.MediaPlayerBase.StatusType.Playing And p.LogReference <> 0) _
            .Select(Function(p) p) _
            .FirstOrDefault

        ' Set only when a playing item's sequence is adopted. It stops the next-up search and the
        ' later Go press.
        Dim restartRequired = False

        ' default is start on command  ..
        Dim restartFromSequence As New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow), 0)

        With station
            ' If there is a 'playing' item the operator may have started this asset after the session has closed ...
            If activeMediaPlayer IsNot Nothing Then
                ' A SequenceBase of zero means the reference did not resolve to a log sequence, so
                ' the time-based default is kept.
                Dim playingLogSequence = .MyriadLog.ReadItemSequence(activeMediaPlayer.LogReference)
                If playingLogSequence.SequenceBase > 0 Then
                    restartFromSequence = playingLogSequence
                    restartRequired = True
                End If
            End If

            ' With nothing playing, the restart point is taken from the log, starting from the
            ' current time.
            If Not restartRequired Then

                ' To assist the restart process ..
                ' See if there is an item that should be playing ..
                Dim nextUpLogSequence = .MyriadLog.ReadFirstItemSequenceAfterTime(Date.UtcNow)
                ' A Reference of zero means no item is scheduled after now.
                If nextUpLogSequence.Reference > 0 Then
                    ' A later base is accepted only if ReadHourStartItem finds an hour start for
                    ' the current base. Otherwise the default of now with index 0 stays.
                    If nextUpLogSequence.SequenceBase > restartFromSequence.SequenceBase Then
                        ' To gain restartFromSequence, we must verify that the item is in this hour ..  
                        Dim hourStart = .MyriadLog.ReadHourStartItem(restartFromSequence.SequenceBase, Me.CmdLineSilent)
                        If hourStart IsNot Nothing Then
                            ' nextUpLogSequence must be within the current hour ..
                            restartFromSequence = nextUpLogSequence
                        End If
                    Else
                        ' The next item falls in the current base or an earlier one, so it is used
                        ' as is.
                        restartFromSequence = nextUpLogSequence
                    End If
                Else
                    ' This may be a Live hour and the next item outside this session may be a long way off ..
                    Dim hourStart = .MyriadLog.ReadHourStartItem(restartFromSequence.SequenceBase, Me.CmdLineSilent)
                    ' When an hour start exists but nothing follows it, the restart point moves to
                    ' the base for one hour from now, with index 0.
                    If hourStart IsNot Nothing Then
                        restartFromSequence = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow.AddHours(1)), 0)
                    End If
                End If
            End If

            ' restartMode set to 'none' when command mode is active is a work around to 'stay in command/stay in sync'
            ' mode and should be prevented at this point.
            ' User may take manual control and abort this process at any
            ' time. 
            Dim params As New ChangeModeParams

            ' PromptStartAfterCurrent is False, so the mode change runs without asking whether to
            ' start after the current item. ForceTakeOnAirControl follows the caller's flag.
            params.StartSequence = restartFromSequence
            params.NewMode = DbCoreShared.QaeModeEnum.Unknown
            params.Reason = ChangeModeReasonEnum.AutoRestart
            params.PromptStartAfterCurrent = False
            params.ForceTakeOnAirControl = requestOnAirControl
            params.SilentMode = Me.CmdLineSilent

            Dim changeModeResult = Await .Qae.ChangeModeAsync(params)
            ' On failure a Startup error event is written and the method returns before Go is
            ' pressed or any notification is sent.
            If changeModeResult = False Then
                Await Me.DirectoryDatabase.AddEventAsync(
                    New EventItem(
                        EventTypeEnum.Startup, EventLevelEnum.Error, My.Resources.GeneralResources.FailedToStartText,
                        DirectoryEventStatusEnum.Unknown))
                Return False
            End If

            ' Go is pressed only when no playing item was resumed. A resumed player is already on
            ' air.
            If Not restartRequired Then
                Dim result = Await .Qae.GoPressedAsync(QaeGoReasonEnum.TakeOnAirControl)

                ' Once Go has been pressed on a remote media engine, a fallback list that is still
                ' running is stopped and cleared.
                If Me._MediaEngine.PlayersType = MediaEngine.PlayerTypeEnum.Remote _
                    AndAlso Me._MediaEngine.RemoteMediaEngineClient IsNot Nothing _
                    AndAlso Me._MediaEngine.RemoteMediaEngineClient.FallbackMediaListIsRunning Then
                    Me._MediaEngine.RemoteMediaEngineClient.StopAndClearFallbackList()
                End If
            End If

            ' We may not be on-air yet - logging will not work
            Dim logParams = GaldeLio.MyriadDatabaseCore6.Notifications.Manager.GetNotificationParams(GaldeLio.MyriadDatabaseCore6.Notifications.NotificationTypeEnum.StationCrashed_Playout, New String() {.StationInfo.StationName})
            ' The null-conditional calls skip the notification when no database or notification
            ' manager exists, because the station may not be on air yet.
            Me._MyriadDatabase?.NotificationManager?.TriggerNotificationAsync(GaldeLio.MyriadDatabaseCore6.Notifications.NotificationTypeEnum.StationRestarted_Playout, CStr(.StationInfo.FamilySettingsStationId), logParams)

            ' Records the startup event with status Complete after a successful restart.
            Await DirectoryDatabase.AddEventAsync(New EventItem(EventTypeEnum.Startup, EventLevelEnum.Error, "", DirectoryEventStatusEnum.Complete))
        End With

        Return True

    End Function

    ''' <summary>
    ''' Shutdown application
    ''' </summary>
    Friend Async Function ShutdownEngineAsync() As Task

        ___BRDebug.EnterMethod2(DebugMode.Function, "")

        ' Licensing shuts down before any shared objects are released. The manager is then set to
        ' Nothing so it is not shut down twice.
        If Me._LicenseManager IsNot Nothing Then
            ' Do this prior to elimination of shared objects etc
            Await Me._LicenseManager.ShutdownLicensingAsync()
            Await Task.Delay(100)
            Me._LicenseManager = Nothing
        End If

        Me.SmartInfoEngines?.Engines?.Clear()

        If Me._AppTimer IsNot Nothing Then
            Me._AppTimer.Stop()
        End If

        If Me.SharedWebServiceHost IsNot Nothing Then
            Me.SharedWebServiceHost.ShutdownListeners()
            Me.SharedWebServiceHost = Nothing
        End If

        If Me.AzureMessagingProvider IsNot Nothing Then
            Console.WriteLine("Disconnecting from event notification provider")
            Await Me.AzureMessagingProvider.DisconnectAsync()
            Me.AzureMessagingProvider.Dispose()
            Me.AzureMessagingProvider = Nothing
        End If

        ' A failed settings save is ignored so that shutdown continues.
        Try
            My.Settings.Save()
        Catch ex As Exception
        End Try

        ' Logout runs only if a user is signed in. Its errors are swallowed so stations still get
        ' closed.
        Try
            If Me.DirectoryDatabase IsNot Nothing AndAlso Me.DirectoryDatabase.CurrentUser IsNot Nothing Then
                Await Me.LogoutAsync(LogoutReasonEnum.Shutdown, False)
            End If
        Catch ex As Exception
        End Try

        ' The dictionary is copied to a list so the loop does not depend on changes that
        ' CloseStationAsync may make to ActiveStations.
        Dim activeStations = Me.ActiveStations.Values.ToList()
        For Each station In activeStations
            If station Is Nothing Then Continue For
            Await Me.CloseStationAsync(station, CloseStationReasonEnum.Shutdown, True)
        Next

        ' The hardware manager's reference to the engine is cleared before the engine is
        ' terminated.
        If Me.HardwareManager IsNot Nothing Then
            Me.HardwareManager.MediaEngine = Nothing
        End If

        Await Me.TerminateMediaEngineAsync(Me.MediaEngine)
        Me.MediaEngine = Nothing

        ' Log Application close
        If Me.DirectoryDatabase IsNot Nothing Then
            ' Records the closure, passing whether Azure storage is disconnected as a string.
            Await Me.DirectoryDatabase.LogApplicationClosedAsync(My.Application.Info, CStr(Not AzureStorage.IsConnected))
            ' Prevent shutdown until all events are handled
            Dim finishLogging As New Threading.Thread(AddressOf Me.FinishLoggingThread)
            ' Join blocks this thread until FinishLoggingThread returns, so pending events are
            ' handled before the database closes below.
            finishLogging.Start()
            finishLogging.Join()
        End If

        Me.PlayoutSettings = Nothing

        Me.CommandProcessor = Nothing

        ' Connections are removed only after logging has finished and the media engine is gone.
        If Me.HardwareManager IsNot Nothing Then
            Me.HardwareManager.RemoveAllConnections()
            Me.HardwareManager = Nothing
        End If

        Me.EventNotifier?.Shutdown()

        ' The database closes near the end because logging and station closure above still use it.
        If Me.MyriadDatabase IsNot Nothing Then
            Me.MyriadDatabase.CloseDatabase()
            Me.MyriadDatabase = Nothing
        End If

        ' The SmoothStream library is terminated last, after everything that may use it has been
        ' released.
        SmoothStreamMethods.TerminateSmxLibrary()
        ___BRDebug.ExitMethod2(DebugMode.Function, "")

    End Function

    ''' <summary>
    ''' Forwards to the three-argument overload with -1 as the middle argument.
    ''' </summary>
    Friend Async Function PromptOpenStationAsync(reason As LoginReasonEnum, silentMode As Boolean) As Task(Of Boolean)
        Return Await Me.PromptOpenStationAsync(reason, -1, silentMode)
    End Function

#End Region

End Class
