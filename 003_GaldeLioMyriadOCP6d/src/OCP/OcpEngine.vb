' Hosts the station output engine as a single shared instance. It loads stations from the
' application's settings and the database, and starts a self-hosted web API with a hub on a fixed
' port, asking to open the firewall when binding fails. It watches for settings changes through
' either a SQL change notification (local database) or Azure topic messages, and rebuilds the
' station list on change. Reloads follow a fixed order: wait for in-flight updates, capture each
' station's state, shut down, reload, start up, then restore state by station ID. Station log
' items feed one shared log, which also echoes every item to the console.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadCore6.SharedSettings
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Messaging
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadOCP6d.Connections
Imports GaldeLio.MyriadOCP6d.Outputs
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.Owin.Hosting

Namespace OCP

    ''' <summary>
    ''' Exposes itself through the shared Current property and raises change notifications so bound
    ''' views can follow the station list, logging and reload-pending flag.
    ''' </summary>
    Public Class OcpEngine
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raises PropertyChanged with the given name; setters call it only when the stored value
        ''' actually changes.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Property MyriadDatabase As MyriadDatabase

        ''' <summary>
        ''' Created once per process before the shared constructor body runs, so the logging setup
        ''' below always has an instance to work on.
        ''' </summary>
        Public Shared ReadOnly Property Current As New OcpEngine

        ''' <summary>
        ''' Points the shared log at the application's logging base path before any other code can
        ''' reach Current.
        ''' </summary>
        Shared Sub New()
            Current.SharedLogging.SetupLogging(My.Application.LoggingBasePath)
        End Sub

        ''' <summary>
        ''' Set by StartupAsync and reused by reloads, so a reload starts up with the same silent
        ''' setting as the first startup.
        ''' </summary>
        Private _SilentMode As Boolean

        ''' <summary>
        ''' Holds the running web host; Nothing means no listener is running, which is how
        ''' StartupAsync decides whether to start one.
        ''' </summary>
        Private _WebAppHost As IDisposable

        Private _OcpStations As New ObjectModel.ObservableCollection(Of OCPStation)

        ''' <summary>
        ''' ObservableCollection does not override Equals, so the setter replaces and notifies only
        ''' when given a different collection instance.
        ''' </summary>
        Public Property OCPStations As ObjectModel.ObservableCollection(Of OCPStation)
            Get
                Return _OcpStations
            End Get
            Set(value As ObjectModel.ObservableCollection(Of OCPStation))
                If _OcpStations Is Nothing OrElse Not _OcpStations.Equals(value) Then
                    _OcpStations = value
                    NotifyPropertyChanged(NameOf(OCPStations))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns False only for Nothing. It returns True even when the station was not in the
        ''' collection, because the result of Remove is ignored.
        ''' </summary>
        Public Function RemoveStation(station As OCPStation) As Boolean

            If station Is Nothing Then Return False

            station.Logging.Add(AppLogItemStruct.SourceTypeEnum.Station,
                                station.StationInfo.StationName,
                                MyriadDatabaseCore6.My.Resources.DatabaseResources.DeletingStationText)
            ' The station is shut down and its log handler removed before it leaves the
            ' collection, so it cannot keep writing into the shared log afterwards.
            station.Shutdown()
            RemoveHandler station.LogItemAdded, AddressOf StationLogItemAdded
            ' The remove happens last, so collection observers see the station disappear only
            ' after it has stopped.
            OCPStations.Remove(station)
            Return True
        End Function

        ''' <summary>
        ''' Swaps one station for another in the same slot and returns True in every case.
        ''' existingStation must not be Nothing, since it is shut down before any lookup.
        ''' </summary>
        Public Function ReplaceGroup(existingStation As OCPStation, newStation As OCPStation) As Boolean

            ' The old station is stopped and unhooked first, so it sends nothing more to the
            ' shared log once the new one takes over.
            existingStation.Shutdown()
            RemoveHandler existingStation.LogItemAdded, AddressOf StationLogItemAdded
            ' Keeps the old position when the station is found, so list order is kept. Otherwise
            ' the new station is appended.
            Dim index As Integer = OCPStations.IndexOf(existingStation)
            If index >= 0 Then
                OCPStations(index) = newStation
            Else
                OCPStations.Add(newStation)
            End If
            ' The handler is attached before Initialise, so log items raised while the new station
            ' starts up reach the shared log.
            AddHandler newStation.LogItemAdded, AddressOf StationLogItemAdded
            newStation.Initialise(My.Application.LoggingBasePath)

            Return True
        End Function

        ''' <summary>
        ''' WithEvents lets the ItemAdded handler below echo each shared log entry to the console.
        ''' </summary>
        Private WithEvents _SharedLogging As New AppLog

        Public Property SharedLogging As AppLog
            Get
                Return _SharedLogging
            End Get
            Set(value As AppLog)
                ' Calls Equals on the current log, so _SharedLogging must not be Nothing when this
                ' setter runs.
                If Not _SharedLogging.Equals(value) Then
                    _SharedLogging = value
                    NotifyPropertyChanged(NameOf(SharedLogging))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Builds the log view model once, lazily, and does nothing when no shared log exists.
        ''' </summary>
        Private Sub SetupLoggingViewModel()
            If _SharedLoggingViewModel Is Nothing Then
                Dim logging As AppLog = SharedLogging
                If logging Is Nothing Then Exit Sub
                SharedLoggingViewModel = New AppLogViewModel(logging)
            End If

        End Sub

        Private _SharedLoggingViewModel As AppLogViewModel

        Public Property SharedLoggingViewModel As AppLogViewModel
            Get
                Return _SharedLoggingViewModel
            End Get
            Set(value As AppLogViewModel)
                If _SharedLoggingViewModel Is Nothing OrElse Not _SharedLoggingViewModel.Equals(value) Then
                    _SharedLoggingViewModel = value
                    NotifyPropertyChanged(NameOf(SharedLoggingViewModel))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Station items reach the shared log only when the station asks for them to be written to
        ''' file. Other items stay with the station's own log.
        ''' </summary>
        Private Sub StationLogItemAdded(sender As OCPStation, logItem As AppLogItemStruct, writeToFile As Boolean)

            If writeToFile Then SharedLogging.Add(logItem)
        End Sub

        ''' <summary>
        ''' Mirrors every shared log entry to the console, which is the main visible output when
        ''' running without a window.
        ''' </summary>
        Private Sub _SharedLogging_ItemAdded(sender As AppLog, item As AppLogItemStruct) Handles _SharedLogging.ItemAdded
            Console.WriteLine(item.ToString)
        End Sub

        ''' <summary>
        ''' Stops each station but leaves them in the collection and leaves the web listener
        ''' running. ShutdownListeners stops the listener separately.
        ''' </summary>
        Public Sub Shutdown()

            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.General,
                              Localisation.My.Resources.GeneralResources.ShuttingDownText)

            If _OcpStations IsNot Nothing Then

                ' Iterates a snapshot so that a station changing the collection during its own
                ' shutdown cannot break the loop.
                For Each station As OCPStation In OCPStations.ToList
                    station.Shutdown()
                Next
            End If

            SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.General,
                              Localisation.My.Resources.GeneralResources.ShutdownCompleteText)
        End Sub

        ''' <summary>
        ''' Starts the OWIN web host and returns whether it is listening. On a listener-level
        ''' failure it can prompt, run netsh to reserve the URL and open the port, and retry once.
        ''' </summary>
        Private Function StartupListener(silentMode As Boolean) As Boolean

            Dim baseUrl As String

            EnterMethod2(DebugMode.Verbose, "")

            ' The port is fixed; the same value is used for the bind, the loopback probes and the
            ' firewall rule.
            Dim port As Integer = 9180

            baseUrl = $"http://+:{port}/"

            Dim fullPath As String = baseUrl & $"{SharedFn.OcpServiceBasePathv6}" & "/"

            Try
                ' Starting the host is the only step whose failure reaches the catch blocks. The
                ' two probe tasks below run on their own, and their errors are swallowed inside
                ' them.
                _WebAppHost = WebApp.Start(Of StartupWebApp)(fullPath)

                ' Fire-and-forget: after one second it requests the status endpoint over loopback
                ' once and ignores the outcome. The method has already returned True by then.
                Task.Run(Async Function()
                             Await Task.Delay(1000)
                             Try
                                 Using client As New HttpClient()
                                     Dim statusUrl As String = $"http://127.0.0.1:{port.ToString}/{SharedFn.OcpServiceBasePathv6}/api/Application/GetStatus"
                                     Await client.GetAsync(statusUrl)
                                 End Using
                             Catch ex As Exception

                             End Try
                         End Function)

                ' Sets the process-wide certificate callback, replacing any earlier one.
                ' Certificates are accepted only when no SSL policy error was reported.
                System.Net.ServicePointManager.ServerCertificateValidationCallback _
                    = Function(sender As Object,
                               certificate As Security.Cryptography.X509Certificates.X509Certificate,
                               chain As Security.Cryptography.X509Certificates.X509Chain,
                               sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
                          Return sslPolicyErrors = Net.Security.SslPolicyErrors.None
                      End Function

                ' Also fire-and-forget: it tries to connect to the hub and disconnect, at most
                ' twice, leaving the loop on the first success and ignoring every failure.
                Task.Run(Async Function()
                             Await Task.Delay(1000)
                             ' Two attempts mean one quiet retry if the hub is not yet reachable
                             ' one second after the host starts.
                             For attempt As Integer = 1 To 2
                                 Try
                                     Dim hubUrl As String = $"http://127.0.0.1:{port.ToString}/{SharedFn.OcpServiceBasePathv6}/"
                                     Using connection As New HubConnection(hubUrl)
                                         connection.CreateHubProxy("OcpStationManager")
                                         Await connection.Start()
                                         connection.Stop()
                                     End Using
                                     Exit For
                                 Catch ex As Exception

                                 End Try
                             Next
                         End Function)

                ' Reached only when the first start succeeded; the probes have not run yet at this
                ' point.
                Console.WriteLine($"API opened at {fullPath}")
                ExitMethod2(DebugMode.Verbose, "")
                Return True

            Catch ex As Exception When TypeOf ex?.InnerException Is Net.HttpListenerException
                ' Only start failures wrapping an HttpListenerException come here; any other
                ' exception goes to the general catch below.
                ReportError("starting the WebApp HTTP listener", ex, True, False)
                ' In silent mode there is no one to prompt, so the method gives up without
                ' touching the firewall or URL reservations.
                If silentMode Then
                    ExitMethod2(DebugMode.Verbose, "Failed")
                    Return False
                End If

                ' The same group name is shown in the prompt and later granted the URL reservation
                ' by netsh.
                Dim everyoneGroup As String = GetEveryoneSecurityGroupName()
                If _SilentMode Then
                    'Can't show dialog, and we can't elevate, so we're guessing it's not working
                    ExitMethod2(DebugMode.Verbose, "Cannot prompt for opening firewall in Daemon mode, trying anyway...")
                ElseIf Not Firewall.PromptForFirewallFix(baseUrl, everyoneGroup) Then
                    ExitMethod2(DebugMode.Verbose, "User declined to try NETSH running automatically")
                    Return False
                End If
                ' Retries the start only when both netsh steps ran. If the setup fails, it falls
                ' through to the final False.
                If SetupFirewallOptions(baseUrl, port, silentMode) Then
                    Try
                        ' This is the single retry. A second failure shows the HTTP service
                        ' information for the port and returns False.
                        _WebAppHost = WebApp.Start(Of StartupWebApp)(fullPath)
                        ExitMethod2(DebugMode.Verbose, "")
                        Return True
                    Catch exception As Exception
                        ReportError(Localisation.My.Resources.GeneralResources.RequestWebListenerForHTTPRequestsErrorText,
                                    exception, silentMode)
                        Firewall.DisplayHttpServiceInformation(port)
                        ExitMethod2(DebugMode.Verbose, "retry Failed")
                        Return False

                    End Try
                End If

                ExitMethod2(DebugMode.Verbose, "Failed to SetupNetShOptions")
                Return False

            Catch ex As Exception
                ' Covers every other start failure, reported with the caller's silent setting, and
                ' no firewall fix is tried.
                ReportError(Localisation.My.Resources.GeneralResources.StartingTheHTTPListenerErrorText, ex, silentMode)
                ExitMethod2(DebugMode.Verbose, "Failed")
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Runs two elevated netsh commands: a URL reservation for the everyone group, then an
        ''' inbound TCP allow rule for the port. It returns True once both processes have exited;
        ''' their exit codes are not checked.
        ''' </summary>
        Friend Function SetupFirewallOptions(baseUrl As String, servicePort As Integer, silentMode As Boolean) As Boolean

            EnterMethod2(DebugMode.Verbose, "")

            Try
                Dim everyoneGroup As String = GetEveryoneSecurityGroupName()

                Dim startInfo1 As New ProcessStartInfo("netsh.exe",
                                                       $"http add urlacl url={baseUrl} user=""{everyoneGroup}""")
                ' The runas verb asks Windows to elevate. If the user declines, Process.Start
                ' throws and the outer catch returns False.
                startInfo1.Verb = "runas"
                Using p As Process = Process.Start(startInfo1)

                    ' Blocks the calling thread, polling every 100 ms, so the reservation exists
                    ' before the firewall rule is added and before the caller retries the bind.
                    While Not p.HasExited
                        Thread.Sleep(100)

                    End While
                End Using

                ' Has its own catch so that a failure adding the firewall rule is reported as a
                ' port-opening error, separate from the reservation error.
                Try
                    Dim netSh As String = $"advfirewall firewall add rule name=""Myriad HTTP Connection"" dir=in action=allow protocol=TCP localport={servicePort.ToInvariantString}"

                    Dim startInfo2 As New ProcessStartInfo("netsh.exe", netSh)
                    startInfo2.Verb = "runas"
                    Using p As Process = Process.Start(startInfo2)

                        While Not p.HasExited
                            Thread.Sleep(100)

                        End While
                    End Using
                    ExitMethod2(DebugMode.Verbose, "")
                    Return True

                Catch ex As Exception
                    ' This report uses the instance's silent flag, while the outer catch uses the
                    ' silentMode parameter.
                    ReportError(String.Format(Localisation.My.Resources.InternetResources.OpeningPortErrorText, servicePort),
                                ex, _SilentMode)
                    ExitMethod2(DebugMode.Verbose, "failed to open FW port")
                    Return False

                End Try

            Catch ex As Exception
                ' Reached when the reservation step fails, including a declined elevation prompt.
                ReportError(Localisation.My.Resources.InternetResources.RequestWindowsToAllowHTTPRequestsErrorText,
                            ex, silentMode)
                ExitMethod2(DebugMode.Verbose, "retry Failed")
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Stops the web host and clears the field even if Dispose throws, so a later StartupAsync
        ''' starts a new listener.
        ''' </summary>
        Public Sub ShutdownListeners()

            EnterMethod2(DebugMode.Verbose, "")

            Try
                ' Dispose errors are swallowed; shutting down goes on regardless.
                _WebAppHost?.Dispose()

            Catch ex As Exception

            Finally
                ' Clearing the field in Finally keeps the rule that Nothing means no listener is
                ' running.
                _WebAppHost = Nothing
            End Try

            ExitMethod2(DebugMode.Verbose, "")

        End Sub

        ''' <summary>
        ''' True from the moment a settings change is noticed until ReloadSettingsAsync finishes. A
        ''' failed debounced reload also clears it.
        ''' </summary>
        Public Property AutomaticSettingReloadPending As Boolean
            Get
                Return _AutomaticSettingReloadPending
            End Get
            Set(value As Boolean)
                If Not _AutomaticSettingReloadPending.Equals(value) Then
                    _AutomaticSettingReloadPending = value
                    NotifyPropertyChanged(NameOf(AutomaticSettingReloadPending))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Created only against a local database; its trigger handler reloads settings.
        ''' </summary>
        Private WithEvents _OutputsChangedNotification As SqlNotification

        ''' <summary>
        ''' Created once in StartupAsync when Azure storage is connected; its queue and topic events
        ''' drive the shutdown and settings handlers below.
        ''' </summary>
        Friend WithEvents AzureMessagingProvider As AzureMessagingProvider

        ''' <summary>
        ''' Only a ShutdownMessage is acted on; every other queue message is ignored.
        ''' </summary>
        Private Sub AzureMessagingProvider_NewQueueMessage(sender As AzureMessagingProvider,
                                                           e As NewQueueMessageEventArgs) _
            Handles AzureMessagingProvider.NewQueueMessage

            If TypeOf e.Message Is ShutdownMessage Then

                Console.WriteLine(Localisation.My.Resources.GeneralResources.ReceivedShutdownMessageText)
                Try
                    ' Shutdown goes through the dispatch service; any exception from dispatching
                    ' is swallowed.
                    DispatchService.Invoke(
                        Async Sub()
                            Await My.Application.ShutdownApplicationAsync(Application.ExitCodesEnum.Ok, True)
                        End Sub)
                Catch ex As Exception

                End Try
            End If
        End Sub

        ''' <summary>
        ''' Debounce token for topic-driven reloads. Each new message cancels the previous source,
        ''' so only the last message in a burst reloads.
        ''' </summary>
        Private _ReloadSettingsCTS As CancellationTokenSource

        ''' <summary>
        ''' Rebuilds the station list from the profile's station IDs. It returns False only when no
        ''' database is given; stations that fail to read or add are skipped or dropped, and True is
        ''' still returned.
        ''' </summary>
        Public Async Function LoadSettingsAsync(database As MyriadDatabase) As Task(Of Boolean)
            EnterMethod2(DebugMode.Verbose, "")

            If database Is Nothing Then
                ExitMethod2(DebugMode.Verbose, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
                Return False
            End If

            ' Stored first so that reloads and the output check use the database most recently
            ' loaded.
            MyriadDatabase = database

            ' Old station objects are dropped here without shutdown; ReloadSettingsAsync shuts
            ' them down before calling this.
            OCPStations.Clear()

            Dim settingsChanged As Boolean

            ' Iterates a copy because stations failing the enabler check are removed from the
            ' profile list inside the loop.
            For Each stationId In My.Application.OcpSettings.Stations.ToList
                Dim reloadStation As OCPStation = Await OCPFN.ReadOcpStationAsync(database,
                                                                                  stationId.StationId,
                                                                                  My.Application.ForceStandardMode, _SilentMode)

                ' A station that cannot be read is skipped but stays in the profile, unlike one
                ' that fails AddStationAsync.
                If reloadStation Is Nothing Then Continue For

                Dim writeSettings As Boolean = False
                ' Against Azure each station's reference must be "StationId" plus its ID, compared
                ' without case. Station 12 needs "StationId12"; a different stored value is
                ' replaced and marked for writing.
                If AzureStorage.IsConnected Then
                    Dim propertyReference As String = $"StationId{reloadStation.StationId}"
                    If Not String.Equals(reloadStation.Settings.StationReference, propertyReference,
                                         StringComparison.InvariantCultureIgnoreCase) Then
                        reloadStation.Settings.StationReference = propertyReference
                        writeSettings = True
                    End If
                End If
                ' Adds the station only if its enabler code allows it; a failure removes its ID
                ' from the profile.
                Dim addStationOk As Boolean = Await AddStationAsync(database, reloadStation)

                ' The profile is saved once after the loop, not once per removal.
                If addStationOk = False Then
                    settingsChanged = True
                    My.Application.OcpSettings.Stations.Remove(stationId)
                End If

                ' The corrected reference is written even when the add failed, because this step
                ' does not depend on addStationOk.
                If writeSettings Then
                    Await database.OcpStorage.WriteStationSettingsAsync(stationId.StationId, reloadStation.Settings, True)
                End If

            Next

            ' Saves only when a station was removed, so an unchanged profile is not rewritten.
            If settingsChanged Then

                My.Application.OcpSettings.SaveProfile()
            End If

            ' The metrics user ID becomes machine name, a dash and the first remaining station's
            ' name; nothing is set when no stations remain.
            Dim stationSettings As StationInfo = My.Application?.OcpSettings?.Stations?.FirstOrDefault
            If stationSettings IsNot Nothing Then _
                Metrics.SetRaygunUserId(My.Computer.Name & "-" & stationSettings?.StationName)

            'Only register for notifications if we are running against a local DB, is is completely unnecessary
            'if we are using the Azure storage provider

            If Not AzureStorage.IsConnected Then
                ' A new notification is built on every load, against the OcpOutputs table of the
                ' current database connection.
                _OutputsChangedNotification =
                    New SqlNotification("OcpOutputs", MyriadDatabase.GetDatabaseConnectionString, True)

                ' Station IDs 3 and 7 give "3,7", so the query watches rows with StationId IN
                ' (3,7).
                Dim ocpIdList As String = String.Join(",",
                                                      My.Application.OcpSettings.Stations.ToList.Select(Function(info) info.StationId))
                ' With no stations the list is empty and no query is registered, since an empty IN
                ' list is not valid SQL.
                If ocpIdList <> "" Then
                    _OutputsChangedNotification.SetupNotification($"SELECT [Settings],[LastModifiedDateUtc] FROM [dbo].[OcpOutputs] WHERE StationId IN ({ocpIdList})",
                                                                  Nothing, True)
                End If
            End If

            ExitMethod2(DebugMode.Verbose, "")
            Return True
        End Function

        ''' <summary>
        ''' Allows one notification-driven reload at a time; triggers that overlap queue up rather
        ''' than run together.
        ''' </summary>
        Private ReadOnly _NotificationReloadLock As New SemaphoreSlim(1, 1)

        ''' <summary>
        ''' Async Sub event handler: a one-second pause, then a serialized reload. Each trigger
        ''' still performs its own reload; there is no debounce here.
        ''' </summary>
        Private Async Sub _OutputsChangedNotification_NotificationTriggered(sender As SqlNotification,
                                                                            e As SqlClient.SqlNotificationEventArgs) _
            Handles _OutputsChangedNotification.NotificationTriggered
            ' Set at once, before the wait, so the pending state is visible while the reload is
            ' queued.
            AutomaticSettingReloadPending = True

            Await Task.Delay(1000)

            ' Waiting on the lock only after the delay lets a second trigger fire while the first
            ' reload is still in its pause.
            Await _NotificationReloadLock.WaitAsync()
            Try
                Await ReloadSettingsAsync()
            Catch ex As Exception
                ReportError("reloading OCP Settings", ex, True)
            Finally
                _NotificationReloadLock.Release()
            End Try

        End Sub

        ''' <summary>
        ''' Full rebuild in a fixed order. Stations whose ID exists before and after get their state
        ''' back; new stations start fresh, and removed ones are dropped.
        ''' </summary>
        Private Async Function ReloadSettingsAsync() As Task

            Const pauseLength As Integer = 500

            ' Keyed by StationId. Dictionary.Add throws if two stations share an ID, and the
            ' callers report that as a reload error.
            Dim stationStates As New Dictionary(Of Integer, OcpStationState)

            If _OcpStations IsNot Nothing Then

                SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.General,
                                  MyriadDatabaseCore6.My.Resources.OCPResources.WaitingForStationsToFinishExistingUpdatesText)

                ' Polls every 500 ms until no station reports an update in progress, so state is
                ' not captured mid-update.
                Do While _OcpStations.Where(Function(g) g.UpdateInProgress).Any

                    Await Task.Delay(pauseLength)
                Loop

                ' State is captured after the wait and before Shutdown so it reflects each
                ' station's last finished update.
                For Each group As OCPStation In _OcpStations
                    stationStates.Add(group.StationId, group.GetState)
                Next

                ' Stops the old stations; LoadSettingsAsync then clears them from the collection.
                Shutdown()
            End If
            ' Reloads against the database already stored, not a new one.
            Await LoadSettingsAsync(MyriadDatabase)

            Await StartupAsync(_SilentMode)

            ' Runs over the rebuilt collection after StartupAsync has initialised every station.
            For Each station As OCPStation In _OcpStations

                If stationStates.ContainsKey(station.StationId) Then
                    station.RestoreState(stationStates(station.StationId))
                    SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Station,
                                      station.StationInfo.StationName,
                                      MyriadDatabaseCore6.My.Resources.OCPResources.RestoredStationStateText)
                    ' Started but not awaited, so the reload carries on while outputs update.
                    station.UpdateOutputsAsync(ForceUpdateModeEnum.None)
                End If
            Next

            ' Runs again after the reload; StartupAsync has already run it once when Azure storage
            ' is connected.
            Await CheckStationsForGaldeLioOutputsAsync()

            ' Cleared only once the whole sequence has finished; an exception before this leaves
            ' the flag set.
            AutomaticSettingReloadPending = False
        End Function

        Private _AutomaticSettingReloadPending As Boolean

        ''' <summary>
        ''' Handles SettingsChangedMessage topics by settings type. Azure and database settings,
        ''' single stations and attributes are refreshed in place; directory, OCP and output changes
        ''' trigger a full, debounced reload.
        ''' </summary>
        Private Async Sub _AzureMessagingProvider_NewMessage(sender As IMessagingProvider, e As NewTopicMessageEventArgs) _
            Handles AzureMessagingProvider.NewTopicMessage

            ' Messages this process sent itself are ignored. This includes the broadcasts from
            ' CheckStationsForGaldeLioOutputsAsync, which therefore do not trigger a reload here.
            If e.IsFromSelf OrElse TypeOf e?.Message IsNot SettingsChangedMessage Then Exit Sub

            Dim settingsMessage As SettingsChangedMessage = DirectCast(e.Message, SettingsChangedMessage)

            ' Each case finishes its own work; only the full-reload case waits on the debounce
            ' token.
            Select Case settingsMessage.SettingsType
                Case SettingsChangedMessage.SettingsTypeEnum.AzureSettings

                    _SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Station,
                                       MyriadDatabaseCore6.My.Resources.DatabaseResources.AzureSettingsChangedReloadingSettingsText)
                    ' Reconnects using the profile name and vault credentials; the database
                    ' settings reload only if the reconnect succeeds.
                    Dim result As BooleanResult = Await AzureStorage.ConnectToAzureAsync(True,
                                                                                         My.Application.SharedSettings.ProfileName,
                                                                                         AzureInfo.GetVaultTenantId,
                                                                                         AzureInfo.GetVaultAppId,
                                                                                         AzureInfo.GetVaultPassword,
                                                                                         True)
                    ' A missing or failed result prints the failure message in red and stops
                    ' without reloading anything.
                    If result Is Nothing OrElse Not result.Result Then
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine(If(result?.FailOrExceptionMessage, ""))
                        Console.ResetColor()
                        Exit Sub
                    End If
                    Console.WriteLine(MyriadDatabaseCore6.My.Resources.DatabaseResources.ReloadingDatabaseSettingsAfterAzureSettingsReloadText)
                    ' Reloads database settings only; the station list is not rebuilt for this
                    ' message type.
                    Await MyriadDatabase.ReloadSettingsAsync(True)
                    Exit Sub

                ' These three types share one debounced path; only the log text and the directory
                ' re-read differ.
                Case SettingsChangedMessage.SettingsTypeEnum.Directory _
                        , SettingsChangedMessage.SettingsTypeEnum.OCP _
                        , SettingsChangedMessage.SettingsTypeEnum.OcpOutputs
                    If settingsMessage.SettingsType = SettingsChangedMessage.SettingsTypeEnum.Directory Then
                        _SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Station,
                                           Localisation.My.Resources.GeneralResources.DirectorySettingsChangedReloadingSettingsText)
                    Else
                        _SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Station,
                                           MyriadDatabaseCore6.My.Resources.OCPResources.OCPSettingsChangedReloadingSettingsText)
                    End If
                    ' Set before the wait so the pending state shows during the two-second delay.
                    AutomaticSettingReloadPending = True
                    ' Cancelling the previous source makes its pending Delay throw
                    ' TaskCanceledException, which is swallowed, so it never reloads.
                    If _ReloadSettingsCTS IsNot Nothing Then

                        _ReloadSettingsCTS.Cancel()
                        _ReloadSettingsCTS = Nothing
                    End If
                    ' Messages at 0 s and 1.5 s cancel the first wait; only the second reloads, at
                    ' about 3.5 s.
                    _ReloadSettingsCTS = New CancellationTokenSource()
                    Dim cancellationToken As CancellationToken = _ReloadSettingsCTS.Token

                    Try
                        ' Directory settings are re-read only after the wait, just before the full
                        ' reload.
                        Await Task.Delay(2000, cancellationToken)

                        If settingsMessage.SettingsType = SettingsChangedMessage.SettingsTypeEnum.Directory Then
                            My.Application.DirectoryDatabase?.ReadSettings(True)
                        End If
                        Await ReloadSettingsAsync()

                        ' Clears the field only if it still holds this message's source, so a
                        ' newer message's token survives.
                        If _ReloadSettingsCTS IsNot Nothing AndAlso _ReloadSettingsCTS.Token.Equals(cancellationToken) Then
                            _ReloadSettingsCTS = Nothing
                        End If

                    Catch ex As Tasks.TaskCanceledException
                        'This looks after every case where a thread is cancelled.
                    Catch ex As Exception
                        ReportError("reloading OCP Settings", ex, True)
                        ' The same ownership check stops a failed older reload from clearing a
                        ' newer message's token or pending flag.
                        If _ReloadSettingsCTS IsNot Nothing AndAlso _ReloadSettingsCTS.Token.Equals(cancellationToken) Then
                            _ReloadSettingsCTS = Nothing
                            AutomaticSettingReloadPending = False
                        End If
                    End Try

                ' Reloads database settings on a new connection, disposed at the end of the Using
                ' block; no stations are rebuilt.
                Case SettingsChangedMessage.SettingsTypeEnum.DatabaseSettings
                    Console.WriteLine(MyriadDatabaseCore6.My.Resources.OCPResources.ReceivedServiceNotificationToReloadDatabaseSettingsText,
                                      ToFixedFormat(DateTime.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), settingsMessage.ToString)

                    Try
                        ' Casting to the base database type gives access to its settings loader,
                        ' which reports success as a Boolean.
                        Using dbConnection As SqlClient.SqlConnection =
                            Await My.Application.MyriadDatabase.GetNewDbConnectionAsync(False)

                            If CType(My.Application.MyriadDatabase, MyriadDatabaseBase).DatabaseSettings.LoadSettings(dbConnection) _
                            Then

                                Console.WriteLine(MyriadDatabaseCore6.My.Resources.OCPResources.ReloadedDatabaseSettingsValueText,
                                                  ToFixedFormat(DateTime.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), settingsMessage.ToString)
                            Else
                                Console.ForegroundColor = ConsoleColor.Red
                                Console.WriteLine(MyriadDatabaseCore6.My.Resources.OCPResources.FailedToReloadDatabaseSettingsValueText,
                                                  ToFixedFormat(DateTime.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), settingsMessage.ToString)
                                Console.ResetColor()
                            End If
                        End Using
                    Catch ex As Exception
                        ReportError("reloading Database Settings", ex, True)
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.WriteLine(settingsMessage)
                        Console.ResetColor()
                    End Try

                ' Refreshes only the station named by the message's SettingsReference, which is
                ' what the output check puts in its broadcasts.
                Case SettingsChangedMessage.SettingsTypeEnum.Station
                    Console.WriteLine(MyriadDatabaseCore6.My.Resources.OCPResources.ReceivedServiceNotificationToReloadStationSettingsValueText,
                                      ToFixedFormat(DateTime.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), settingsMessage.ToString)
                    Try
                        ' A False result is printed in red; an exception is reported and the
                        ' message is echoed in yellow.
                        If My.Application.MyriadDatabase.RefreshStationSettings(settingsMessage.SettingsReference, True) Then

                            Console.WriteLine(MyriadDatabaseCore6.My.Resources.OCPResources.ReloadedStationSettingsValueText,
                                              ToFixedFormat(DateTime.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), settingsMessage.ToString)
                        Else
                            Console.ForegroundColor = ConsoleColor.Red
                            Console.WriteLine(MyriadDatabaseCore6.My.Resources.OCPResources.FailedToReloadStationSettingsValueText,
                                              ToFixedFormat(DateTime.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), settingsMessage.ToString)
                            Console.ResetColor()

                        End If
                    Catch ex As Exception
                        ReportError("reloading Station Settings", ex, True)
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.WriteLine(settingsMessage)
                        Console.ResetColor()
                    End Try

                ' Re-caches every station's attributes; the message reference does not narrow it.
                Case SettingsChangedMessage.SettingsTypeEnum.StationAttribute
                    Console.WriteLine(MyriadDatabaseCore6.My.Resources.OCPResources.ReceivedServiceNotificationToReloadStationAttributesValueText,
                                      ToFixedFormat(DateTime.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), settingsMessage.ToString)
                    Try
                        ' Success is printed only after the cache finishes; any failure goes to
                        ' the yellow echo below.
                        Await My.Application.MyriadDatabase.CacheAllStationAttributesAsync()
                        Console.WriteLine(MyriadDatabaseCore6.My.Resources.OCPResources.ReloadedAllStationAttributesValueText,
                                          ToFixedFormat(DateTime.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), settingsMessage.ToString)

                    Catch ex As Exception
                        ReportError("reloading Station Attributes", ex, True)
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.WriteLine(settingsMessage)
                        Console.ResetColor()
                    End Try

            End Select
        End Sub

        ''' <summary>
        ''' Adds a station only when its enabler code is present and allows OCP; it returns False
        ''' for Nothing or a missing or disallowed code.
        ''' </summary>
        Public Async Function AddStationAsync(database As MyriadDatabase, station As OCPStation) As Task(Of Boolean)

            If station Is Nothing Then Return False

            ' The station's enabler status is read from the database before the station joins the
            ' collection.
            Dim enablerStatus _
                As Stations.StationEnablerCodeInfo =
                Await database.ReadStationEnablerCodeAsync(station.StationId, False, False, True)

            ' A missing code and a code without OCP are treated alike: a red console line, and the
            ' station is not added.
            If enablerStatus Is Nothing OrElse Not enablerStatus.Ocp Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.FailedNoOcpEnabledStationEnablerCodeForStation0Id1Text,
                                                station.StationInfo.StationName, station.StationId))
                Console.ResetColor()
                Return False
            End If

            ' Hooking the log handler before Initialise lets start-up log items reach the shared
            ' log.
            OCPStations.Add(station)
            AddHandler station.LogItemAdded, AddressOf StationLogItemAdded
            ' StartupAsync initialises every station again, so stations added here are initialised
            ' twice on a normal load.
            station.Initialise(My.Application.LoggingBasePath)

            Return True

        End Function

        ''' <summary>
        ''' Stores the silent setting, starts the web listener if none runs, initialises stations
        ''' and, with Azure storage, sets up messaging once and checks outputs.
        ''' </summary>
        Public Async Function StartupAsync(silent As Boolean) As Task
            ' Later reloads pass this stored value back into StartupAsync.
            _SilentMode = silent

            ' The listener's result is ignored; start-up goes on even if binding failed.
            If _WebAppHost Is Nothing Then
                StartupListener(_SilentMode)
            End If
            ' Every station in the collection is initialised, including those already initialised
            ' by AddStationAsync.
            For Each station As OCPStation In OCPStations
                station.Initialise(My.Application.LoggingBasePath)
            Next
            ' Messaging and the output check run only with Azure storage; with a local database
            ' the SQL notification does this work.
            If AzureStorage.IsConnected Then

                Dim azureSettings As AzureStorage.AzureSettings = My.Application.AzureSettings
                ' Creates the provider once per process, and only when a service bus endpoint is
                ' set; the string comparison is False for an empty or missing endpoint.
                If AzureMessagingProvider Is Nothing _
                    AndAlso azureSettings.ServiceBusEndPoint > "" Then
                    SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Station, "Connecting to event notification provider...")
                    ' Location 4 gives the client ID "OCP4".
                    Dim serviceClientId As String = "OCP" _
                                                    & My.Application.SharedSettings.LocationId.ToInvariantString
                    AzureMessagingProvider = New AzureMessagingProvider(azureSettings.ServiceBusEndPoint,
                                                                        serviceClientId)
                    Dim clientCreateResult As BooleanResult = AzureMessagingProvider.CreateServiceClient
                    If clientCreateResult?.Result = True Then
                        ' Subscribes to DatabaseChanged and may send on it and on
                        ' LocationStationsChanged; that is the topic the output check broadcasts
                        ' on.
                        Dim topicsToSubscribe As New List(Of TopicStructure)
                        Dim topicsToSend As New List(Of TopicStructure)

                        ' The same structure goes in both lists, so this process both receives and
                        ' sends DatabaseChanged messages.
                        Dim dbChangedQueue As New TopicStructure() With {
                            .Topic = TopicStructure.TopicEnum.DatabaseChanged
                            }
                        topicsToSubscribe.Add(dbChangedQueue)
                        topicsToSend.Add(dbChangedQueue)

                        ' Send only: this process does not subscribe to location station changes.
                        Dim locationChangedQueue As New TopicStructure() With {
                            .Topic = TopicStructure.TopicEnum.LocationStationsChanged
                            }
                        topicsToSend.Add(locationChangedQueue)

                        ' Registers topics only after the service client was created; a failed
                        ' client skips topics and the queue.
                        Await AzureMessagingProvider.AddTopicAsync(topicsToSubscribe, topicsToSend)

                        ' Listens on the UnitLocationChanged queue, where the ShutdownMessage
                        ' handled above can arrive.
                        Await AzureMessagingProvider.AddQueueAsync(
                            New QueueStructure() _
                                {
                                    New QueueStructure() _
                                        With {
                                        .Queue =
                                            QueueStructure.QueueEnum.UnitLocationChanged
                                            }
                                }.ToList, Nothing)

                    End If
                    ' Logged even when client creation failed, since it sits outside that check.
                    SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Station,
                                      Localisation.My.Resources.GeneralResources.ConnectingToEventNotificationProviderCompletedText)

                End If
                ' Runs on every Azure start-up, including each reload.
                Await CheckStationsForGaldeLioOutputsAsync()
            End If

        End Function

        ''' <summary>
        ''' Runs only against Azure storage. A station sends now-playing to the media engine unless
        ''' it has a GaldeLioOutput or an HttpOutput whose destination contains that host, matched
        ''' without regard to case.
        ''' </summary>
        Private Async Function CheckStationsForGaldeLioOutputsAsync() As Task

            ' Repeats the Azure check so that the reload path, which calls this directly, also
            ' does nothing without Azure.
            If AzureStorage.IsConnected Then
                For Each station As OCPStation In OCPStations

                    ' Stations whose settings cannot be read are skipped unchanged.
                    Dim ocpSettings As StationSettings = MyriadDatabase.ReadStationSettings(station.StationId)?.Result
                    If ocpSettings Is Nothing Then Continue For

                    ' Starts True; the first matching output sets it False and ends the scan.
                    Dim outputOk As Boolean = True
                    ' A station with no outputs keeps True and so sends now-playing to the media
                    ' engine.
                    For Each output As OcpOutputBase In station.Outputs
                        If TypeOf output Is GaldeLioOutput Then
                            outputOk = False
                            Exit For
                        ElseIf TypeOf output Is HttpOutput _
                            AndAlso output.DestinationText.IndexOf(
                                "api.vendor.example", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                            outputOk = False
                            Exit For
                        End If
                    Next
                    ' Nothing changes when the stored flag already matches, so no setting is
                    ' written and nothing is broadcast.
                    If ocpSettings.NowPlaying.SendNowPlayingToMediaEngine = outputOk Then Continue For
                    ocpSettings.NowPlaying.SendNowPlayingToMediaEngine = outputOk

                    ' The numeric copy holds -1 for True and 0 for False, matching the integer
                    ' value of True in Visual Basic.
                    ocpSettings.NumericSetting("OCP.SendNowPlayingToMediaEngine") = If(outputOk, -1, 0)
                    ' Without a messaging provider the change is set locally but not broadcast.
                    If AzureMessagingProvider Is Nothing Then Continue For
                    Dim topic As _
                        New TopicStructure(TopicStructure.TopicEnum.DatabaseChanged)

                    ' A Station-type message whose reference is the station ID makes other
                    ' listeners refresh that one station's settings.
                    Dim message As New SettingsChangedMessage() _
                            With {
                                .SettingsType = SettingsChangedMessage.SettingsTypeEnum.Station _
                                , .SettingsReference = ocpSettings.StationId
                                }
                    Await AzureMessagingProvider.SendTopicMessageAsync(
                        topic, message)

                Next
            End If

        End Function

    End Class

End Namespace
