' Hosts the automatic importer: it holds the list of importer groups, funnels every group's log
' entries into one shared log, exposes an HTTP API through an OWIN web host, and reloads groups
' when their stored settings change. The intended call order is Init, then LoadSettingsAsync to
' build Groups, then StartupAsync to initialise each group, arm change notifications and open the
' listener. Changes arrive either through a SQL notification on the ImporterGroups table (no Azure
' storage) or through Azure Service Bus topic and queue messages (Azure storage connected). A
' reload waits for running checks to finish, then runs ShutdownAsync, LoadSettingsAsync and
' StartupAsync again.
Imports System.Net.Http
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadAutoImporter6d.My.Resources
Imports System.IO
Imports Microsoft.Owin.Hosting
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadAutoImporter6d.Connections
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadCore6.ServiceMessaging

Namespace AutoImporter

  ''' <summary>
  ''' One process-wide engine reached through Current; the group list, web host, SQL notification
  ''' and messaging provider are all instance state that ShutdownAsync tears down and StartupAsync
  ''' rebuilds.
  ''' </summary>
  Public Class AutoImportEngine

#Region "Current"

    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raised by the Groups and AutomaticSettingReloadPending setters only when their value
    ''' actually changes, so bound views are not refreshed on assignments that change nothing.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
      RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Created once when the class is first used; all callers share this instance rather than
    ''' creating their own engine.
    ''' </summary>
    Public Shared ReadOnly Property Current As New AutoImportEngine

#End Region

    ''' <summary>
    ''' Holds the OWIN host returned by WebApp.Start; Nothing means no listener is running, which
    ''' ShutdownListeners relies on.
    ''' </summary>
    Private _WebAppHost As IDisposable
    ''' <summary>
    ''' Captured by Init and used by StartupAsync when it opens the listener, in place of the
    ''' silentMode argument StartupAsync itself receives.
    ''' </summary>
    Private _silentMode As Boolean

    Public Property MyriadDatabase As MyriadDatabaseCore6.MyriadDatabase

    ''' <summary>
    ''' Must run before LoadSettingsAsync, which returns False while MyriadDatabase is still
    ''' Nothing.
    ''' </summary>
    Public Sub Init(database As MyriadDatabaseCore6.MyriadDatabase, loggingBasePath As String, silentMode As Boolean)
      MyriadDatabase = database
      _LoggingBasePath = loggingBasePath
      _silentMode = silentMode
    End Sub

    Public ReadOnly Property LoggingBasePath As String

    ''' <summary>
    ''' Replacing the collection notifies only when the new value is not Equal to the current one;
    ''' adding or removing items goes through the ObservableCollection's own change events instead.
    ''' </summary>
    Public Property Groups As ObjectModel.ObservableCollection(Of ImporterGroup)
      Get
        Return _Groups
      End Get
      Set(value As ObjectModel.ObservableCollection(Of ImporterGroup))
        ' The Nothing check also lets an assignment through when the field was cleared, so the
        ' first real value always notifies.
        If _Groups Is Nothing OrElse Not _Groups.Equals(value) Then
          _Groups = value
          NotifyPropertyChanged("Groups")
        End If
      End Set
    End Property
    ''' <summary>
    ''' Starts as an empty collection, so Groups is never Nothing unless a caller assigns Nothing.
    ''' </summary>
    Private _Groups As New ObjectModel.ObservableCollection(Of ImporterGroup)

    ''' <summary>
    ''' Returns False only for a Nothing group; every other group is added, hooked into the shared
    ''' log and started.
    ''' </summary>
    Public Function AddImporterGroup(group As ImporterGroup) As Boolean
      If group Is Nothing Then Return False

      Groups.Add(group)
      AddHandler group.LogItemAdded, AddressOf ImporterGroupLogItemAdded
      ' Initialisation is not awaited and runs non-silently, so True is returned before the group
      ' has finished starting and any startup failure surfaces through the group's own logging.
      group.InitialiseGroupAsync(group.GetLogPath(My.Application.LoggingBasePath), False)
      Return True
    End Function

    ''' <summary>
    ''' Removes the group from the Engine. Returns true is group has been removed or doesn't exist, false if removal failed for any reason.
    ''' </summary>
    Public Function RemoveGroup(group As ImporterGroup) As Boolean
      ' The deletion is logged on the group before shutdown, so the entry still reaches the shared
      ' log while the handler is attached.
      If group Is Nothing Then Return False

      group.Logging.Add(AppLogItemStruct.SourceTypeEnum.SoftwarePlugin,
                        group.GroupName, ImporterGroupResources.DeletingGroupText)
      ' The group is stopped before it is unhooked and removed, so log items raised during
      ' shutdown are still forwarded.
      group.ShutdownGroup()
      RemoveHandler group.LogItemAdded, AddressOf ImporterGroupLogItemAdded
      Groups.Remove(group)

      Return True
    End Function

    ''' <summary>
    ''' Replaces the current group in the Engine, Returns true if replaced, false if failed for any reason
    ''' </summary>
    Public Function ReplaceGroup(existingGroup As ImporterGroup, newGroup As ImporterGroup) As Boolean
      existingGroup.ShutdownGroup()
      RemoveHandler existingGroup.LogItemAdded, AddressOf ImporterGroupLogItemAdded

      ' IndexOf uses Equals; when existingGroup is not in Groups, newGroup is neither inserted nor
      ' initialised and False is returned.
      Dim existingGroupPosition = Groups.IndexOf(existingGroup)
      If existingGroupPosition >= 0 Then
        ' Assigning through the indexer keeps the group's position in the list and raises a single
        ' Replace change on the ObservableCollection.
        Groups(existingGroupPosition) = newGroup
      Else
        Return False
      End If

      ' The new group is hooked before it is initialised so its startup log entries reach the
      ' shared log.
      AddHandler newGroup.LogItemAdded, AddressOf ImporterGroupLogItemAdded
      newGroup.InitialiseGroupAsync(newGroup.GetLogPath(My.Application.LoggingBasePath), False)

      Return True
    End Function

    ''' <summary>
    ''' Single log shared by the engine and, through ImporterGroupLogItemAdded, by every attached
    ''' group.
    ''' </summary>
    Private WithEvents _SharedLogging As New AppLog
    Public ReadOnly Property SharedLogging As AppLog
      Get
        Return _SharedLogging
      End Get
    End Property

    ''' <summary>
    ''' Forwards a group's log item into the shared log, which in turn writes it to the console
    ''' through _SharedLogging_ItemAdded.
    ''' </summary>
    Private Sub ImporterGroupLogItemAdded(sender As ImporterGroup, logItem As AppLogItemStruct)
      _SharedLogging.Add(logItem)
    End Sub

    ''' <summary>
    ''' Runs for every item added to the shared log, whether it came from a group or from the engine
    ''' itself.
    ''' </summary>
    Private Sub _SharedLogging_ItemAdded(sender As AppLog, item As AppLogItemStruct) Handles _SharedLogging.ItemAdded
      'For now, just show in Console - later perhaps raise event and allow UI to display it
      Console.WriteLine(item.ToString)
    End Sub

    ''' <summary>
    ''' Starts the OWIN web host on port 9180 and returns True once it is listening; on an
    ''' HttpListenerException it may configure the URL reservation and firewall through netsh and
    ''' retry once.
    ''' </summary>
    Private Function StartupListener(silentMode As Boolean) As Boolean
      EnterMethod2()
      Dim MyPort As Integer = 9180
      Dim baseUrl As String = String.Format("http://+:{0}/", MyPort)
      Dim queryUrl As String = baseUrl & String.Format("{0}", SharedFn.AutoImporterServiceBasePath) & "/"

      Try
        _WebAppHost = WebApp.Start(Of Connections.StartupWebApp)(queryUrl)

        ' Fire-and-forget warm-up call: the task is not awaited, so startup does not wait for it.
        Task.Run(Async Function()
                   'Give time for the OWIN mapped paths to generate so status aggregator get works well
                   Await Task.Delay(1000)

                   Try
                     Using client As New HttpClient()
                       ' The response is discarded and any exception is swallowed; only the
                       ' request itself matters here.
                       Dim response = Await client.GetAsync(String.Format("http://127.0.0.1:{0}/{1}/api/Application/GetStatus", MyPort.ToString, SharedFn.AutoImporterServiceBasePath))
                     End Using
                   Catch ex As Exception
                   End Try
                 End Function)

        ' This callback is process-wide, so every HTTPS request made by the process accepts a
        ' server certificate only when there are no policy errors.
        Net.ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, sslPolicyErrors) sslPolicyErrors = Net.Security.SslPolicyErrors.None
        Console.WriteLine(String.Format(Localisation.My.Resources.InternetResources.ApiOpenedAt0Text, queryUrl))

        ExitMethod2()
        Return True
      Catch ex As Exception When TypeOf ex?.InnerException Is System.Net.HttpListenerException
        ReportError("starting the WebApp HTTP listener", ex, True, False)
        ' Silent runs never prompt and never run netsh; they give up right after logging.
        If silentMode Then
          ExitMethod2(, "Failed")
          Return False
        Else
          Dim securitygroup As String = GetEveryoneSecurityGroupName()
          If silentMode Then
            ExitMethod2(, "Cannot prompt for opening firewall in Daemon mode, trying anyway...")
          Else
            ' Declining the prompt returns False without touching netsh.
            If Not Firewall.PromptForFirewallFix(baseUrl, securitygroup) Then
              ExitMethod2(, "User declined to try NETSH running automatically")
              Return False
            End If
          End If
          ' The retry only happens when both netsh steps report success; a second failure shows
          ' HTTP service information for the port and gives up.
          If SetupFirewallOptions(baseUrl, MyPort, silentMode) Then
            Try
              _WebAppHost = WebApp.Start(Of Connections.StartupWebApp)(queryUrl)
              ExitMethod2()
              Return True
            Catch ex2 As Exception
              ReportError(Localisation.My.Resources.GeneralResources.RequestWebListenerForHTTPRequestsErrorText, ex2, silentMode)
              Firewall.DisplayHttpServiceInformation(MyPort)
              ExitMethod2(, "retry Failed")
              Return False
            End Try
          Else
            ExitMethod2(, "Failed to SetupNetShOptions")
            Return False
          End If
        End If
      Catch ex As Exception
        ' Generic start-up failures are reported using the caller's silent flag, while the
        ' listener-exception path above always reports silently.
        ReportError(Localisation.My.Resources.GeneralResources.StartingTheHTTPListenerErrorText, ex, silentMode)
        ExitMethod2(, "Failed")
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Runs two elevated netsh commands in order: reserve the base URL for the everyone security
    ''' group, then add an inbound TCP allow rule for the port.
    ''' </summary>
    Friend Function SetupFirewallOptions(baseUrl As String, servicePort As Integer, silentMode As Boolean) As Boolean
      EnterMethod2()
      Try
        Dim securitygroup As String = GetEveryoneSecurityGroupName()

        Dim procStartInfo = New ProcessStartInfo("netsh.exe",
                                               String.Format("http add urlacl url={0} user=""{1}""", baseUrl, securitygroup))
        ' The runas verb asks Windows to run netsh elevated, so the user may see an elevation
        ' prompt.
        procStartInfo.Verb = "runas"

        Using p As Process = Process.Start(procStartInfo)
          ' Polls every 100 ms until netsh exits; the exit code is not read, so True means the
          ' commands ran to completion, not that netsh accepted them.
          While Not p.HasExited
            Threading.Thread.Sleep(100)
          End While
        End Using

        Try
          ' For port 9180 this adds an inbound allow rule named "Myriad HTTP Connection" with
          ' localport=9180.
          Dim servicePortParams As String = String.Format("advfirewall firewall add rule name=""Myriad HTTP Connection"" dir=in action=allow protocol=TCP localport={0}", ToInvariantString(servicePort))
          procStartInfo = New ProcessStartInfo("netsh.exe", servicePortParams)
          procStartInfo.Verb = "runas"

          Using p As Process = Process.Start(procStartInfo)
            While Not p.HasExited
              Threading.Thread.Sleep(100)
            End While
          End Using

          ExitMethod2()
          Return True
        Catch ex As Exception
          ReportError(String.Format(Localisation.My.Resources.InternetResources.OpeningPortErrorText, servicePort), ex, silentMode)
          ExitMethod2(, "failed to open FW port")
          Return False
        End Try
      Catch ex As Exception
        ' Reached when the URL reservation step fails; the port rule is then never attempted.
        ReportError(Localisation.My.Resources.InternetResources.RequestWindowsToAllowHTTPRequestsErrorText, ex, silentMode)
        ExitMethod2(, "retry Failed")
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Safe to call repeatedly: errors while disposing are ignored and the host field is always
    ''' cleared, so StartupListener can run again.
    ''' </summary>
    Public Sub ShutdownListeners()
      EnterMethod2()
      Try
        _WebAppHost?.Dispose()
      Catch ex As Exception
      Finally
        _WebAppHost = Nothing
      End Try
      ExitMethod2()
    End Sub

#Region "Setting reloads"

    ''' <summary>
    ''' True from the moment a settings change is noticed until ReloadSettingsAsync has finished
    ''' rebuilding the groups; the setter notifies only on a real change.
    ''' </summary>
    Public Property AutomaticSettingReloadPending As Boolean
      Get
        Return _AutomaticSettingReloadPending
      End Get
      Set(value As Boolean)
        If Not _AutomaticSettingReloadPending.Equals(value) Then
          _AutomaticSettingReloadPending = value
          NotifyPropertyChanged("AutomaticSettingReloadPending")
        End If
      End Set
    End Property
    Private _AutomaticSettingReloadPending As Boolean

    ''' <summary>
    ''' SQL notification on the ImporterGroups table, created by StartupAsync only when Azure
    ''' storage is not connected; its trigger starts a full reload.
    ''' </summary>
    Private WithEvents _GroupsChangedNotification As SqlNotification
    ''' <summary>
    ''' Does nothing when no notification was created, for example when Azure storage is connected.
    ''' </summary>
    Public Sub StopWatchingForSettingsChanges()
      _GroupsChangedNotification?.StopNotification()
    End Sub

    ''' <summary>
    ''' Created by StartupAsync when Azure storage is connected and a Service Bus endpoint is
    ''' configured; cleared by ShutdownAsync.
    ''' </summary>
    Friend WithEvents AzureMessagingProvider As AzureMethods.AzureMessagingProvider

    ''' <summary>
    ''' Only ShutdownMessage is acted on; the application shutdown is dispatched onto the dispatcher
    ''' with exit code Ok, and errors from dispatching are ignored.
    ''' </summary>
    Private Sub AzureMessagingProvider_NewQueueMessage(sender As AzureMethods.AzureMessagingProvider, e As NewQueueMessageEventArgs) Handles AzureMessagingProvider.NewQueueMessage
      If TypeOf e.Message Is ShutdownMessage Then
        Console.WriteLine(Localisation.My.Resources.GeneralResources.ReceivedShutdownMessageText)
        Try
          DispatchService.Invoke(Async Sub()
                                   Await My.Application.ShutdownApplicationAsync(Application.ExitCodesEnum.Ok, True)
                                 End Sub)
        Catch ex As Exception
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Reads the groups for this location, seeds a default set when the database has none and Azure
    ''' storage is not connected, keeps only enabled groups and hooks each into the shared log;
    ''' returns False only when no database is open.
    ''' </summary>
    Public Async Function LoadSettingsAsync(silentMode As Boolean) As Task(Of Boolean)
      EnterMethod2()
      If MyriadDatabase Is Nothing Then
        ExitMethod2(, DatabaseResources.NoDatabaseOpenText)
        Return False
      End If

      ' The location comes from the application's shared settings rather than from
      ' MyriadDatabase.LocationId, which StartupAsync uses for the SQL notification.
      Dim defaultImportGroups As List(Of ImporterGroup) = Await MyriadDatabase.ImporterGroupStorage.ReadImporterGroupsAsync(My.Application.SharedSettings.LocationId, silentMode)

      ' A Nothing result is treated like an empty list, so it also triggers the default groups
      ' below.
      If defaultImportGroups Is Nothing Then defaultImportGroups = New List(Of ImporterGroup)

      ' And evaluates both sides; the defaults are created only when the read returned no groups
      ' and Azure storage is not connected.
      If defaultImportGroups.Count = 0 And Not AzureStorage.IsConnected Then
        'Set up Group defaults
        Dim group As New ImporterGroup(MyriadDatabase)
        With group
          .Settings = New GroupSettings
          .GroupName = DatabaseResources.SongsText
          ' The Guid is computed from the group name, so each default group's identity follows its
          ' localised name.
          .Guid = GetGuidForString(.GroupName)
          ' Because this branch runs only while AzureStorage.IsConnected was False, this and the
          ' two following groups are written disabled with PostImportAction DoNothing.
          .IsEnabled = AzureStorage.IsConnected
          With .Settings
            .SourceType = GroupSettings.SourceTypeEnum.File
            .SourceFileSelectionType = GroupSettings.SourceFileSelectionTypeEnum.AllFiles
            .FileSourcePath = "C:\Myriad\Import\Songs"
            .SourceFilenameExtensions = "wav,mp3,zip"
            .PostImportAction = If(AzureStorage.IsConnected, GroupSettings.PostImportActionEnum.Move, GroupSettings.PostImportActionEnum.DoNothing)
            .MoveFileOnFailure = True
            .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.DefaultFitting
            .DestinationMediaItemType = DestinationTypeEnum.Song
            .CheckInterval = New TimeSpan(0, 0, 60)
          End With
        End With
        defaultImportGroups.Add(group)

        Dim result As BooleanResult = Await MyriadDatabase.ImporterGroupStorage.WriteImporterGroupAsync(group, Nothing)
        ' The message box appears only when a result came back, the run is not silent and the
        ' failure text is non-empty; a Nothing message counts as "" in VB string comparison, so it
        ' fails the > "" test.
        If Not result Is Nothing Then If Not silentMode Then If result.FailOrExceptionMessage > "" Then System.Windows.MessageBox.Show(result.FailOrExceptionMessage,
                                                                                                                        GetApplicationTitle,
                                                                                                                        System.Windows.MessageBoxButton.OK,
                                                                                                                        System.Windows.MessageBoxImage.Exclamation)

        'Set up Group defaults
        group = New ImporterGroup(MyriadDatabase)
        With group
          .Settings = New GroupSettings
          .GroupName = DatabaseResources.LinksText
          .Guid = GetGuidForString(.GroupName)
          .IsEnabled = AzureStorage.IsConnected
          With .Settings
            .SourceType = GroupSettings.SourceTypeEnum.File
            .SourceFileSelectionType = GroupSettings.SourceFileSelectionTypeEnum.AllFiles
            .FileSourcePath = "C:\Myriad\Import\Links"
            .SourceFilenameExtensions = "wav,mp3,zip"
            .PostImportAction = If(AzureStorage.IsConnected, GroupSettings.PostImportActionEnum.Move, GroupSettings.PostImportActionEnum.DoNothing)
            .MoveFileOnFailure = True
            .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.DefaultFitting
            .DestinationMediaItemType = DestinationTypeEnum.Link
            .CheckInterval = New TimeSpan(0, 0, 60)
          End With
        End With
        defaultImportGroups.Add(group)

        result = Await MyriadDatabase.ImporterGroupStorage.WriteImporterGroupAsync(group, Nothing)
        If Not result Is Nothing Then If Not silentMode Then If result.FailOrExceptionMessage > "" Then System.Windows.MessageBox.Show(result.FailOrExceptionMessage,
                                                                                                                        GetApplicationTitle,
                                                                                                                        System.Windows.MessageBoxButton.OK,
                                                                                                                        System.Windows.MessageBoxImage.Exclamation)

        'Set up Group defaults
        group = New ImporterGroup(MyriadDatabase)
        With group
          .Settings = New GroupSettings
          .GroupName = MyriadMediaEngineCore6.My.Resources.ItemTypeResources.AdvertsText
          .Guid = GetGuidForString(.GroupName)
          .IsEnabled = AzureStorage.IsConnected
          With .Settings
            .SourceType = GroupSettings.SourceTypeEnum.File
            .SourceFileSelectionType = GroupSettings.SourceFileSelectionTypeEnum.AllFiles
            .FileSourcePath = "C:\Myriad\Import\Adverts"
            .SourceFilenameExtensions = "wav,mp3,zip"
            .PostImportAction = If(AzureStorage.IsConnected, GroupSettings.PostImportActionEnum.Move, GroupSettings.PostImportActionEnum.DoNothing)
            .MoveFileOnFailure = True
            .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.DefaultFitting
            .DestinationMediaItemType = DestinationTypeEnum.Advert
            .CheckInterval = New TimeSpan(0, 0, 60)
          End With
        End With
        defaultImportGroups.Add(group)

        result = Await MyriadDatabase.ImporterGroupStorage.WriteImporterGroupAsync(group, Nothing)
        If Not result Is Nothing Then If Not silentMode Then If result.FailOrExceptionMessage > "" Then System.Windows.MessageBox.Show(result.FailOrExceptionMessage,
                                                                                                                        GetApplicationTitle,
                                                                                                                        System.Windows.MessageBoxButton.OK,
                                                                                                                        System.Windows.MessageBoxImage.Exclamation)

        'Set up news group
        group = New ImporterGroup(MyriadDatabase)
        With group
          .Settings = New GroupSettings
          .GroupName = "Radio News Hub (News)"
          .Guid = GetGuidForString(.GroupName)
          .IsEnabled = False
          With .Settings
            .SourceType = GroupSettings.SourceTypeEnum.File
            ' Expanded at creation time, so the stored path holds the current user's profile
            ' folder rather than the variable.
            .FileSourcePath = Environment.ExpandEnvironmentVariables("%UserProfile%\Dropbox\RNH-bulletins")
            .SourceFileSelectionType = GroupSettings.SourceFileSelectionTypeEnum.SpecificFile
            .SpecificSourceFilename = "news.mp3"
            .PostImportAction = GroupSettings.PostImportActionEnum.DoNothing
            .MoveFileOnFailure = True
            .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.DefaultFitting
            .DestinationMediaItemType = DestinationTypeEnum.News
            .UseOverrideItemTitle = True
            .OverrideItemTitle = ImporterGroupResources.TheLatestNewsFromRadioNewsHubText
            .UseOverrideItemDescription = True
            ' The <CURRENTDATETIME> token is passed literally into the formatted description text
            ' and stored that way.
            .OverrideItemDescription = String.Format(OCPResources.ImportedAtValueText, "<CURRENTDATETIME>")
            .CheckInterval = New TimeSpan(0, 0, 60)
          End With
        End With
        defaultImportGroups.Add(group)

        result = Await MyriadDatabase.ImporterGroupStorage.WriteImporterGroupAsync(group, Nothing)
        If Not result Is Nothing Then If Not silentMode Then If result.FailOrExceptionMessage > "" Then System.Windows.MessageBox.Show(result.FailOrExceptionMessage,
                                                                                                                        GetApplicationTitle,
                                                                                                                        System.Windows.MessageBoxButton.OK,
                                                                                                                        System.Windows.MessageBoxImage.Exclamation)

        'Set up example media group
        group = New ImporterGroup(MyriadDatabase)
        With group
          .Settings = New GroupSettings
          .GroupName = ImporterGroupResources.ExampleMediaFileImportGroupText
          .Guid = GetGuidForString(.GroupName)
          .IsEnabled = False
          With .Settings
            .SourceType = GroupSettings.SourceTypeEnum.File
            .SourceFileSelectionType = GroupSettings.SourceFileSelectionTypeEnum.AllFiles
            ' The two example groups are always written disabled, whatever the Azure state.
            .FileSourcePath = "c:\MyNewFiles"
            .SourceFilenameExtensions = "wav,mp3,aac,m4a,mp4"
            .PostImportAction = GroupSettings.PostImportActionEnum.DoNothing
            .MoveFileOnFailure = True
            .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.DefaultFitting
            .DestinationMediaItemType = DestinationTypeEnum.Media
            .CheckInterval = New TimeSpan(0, 0, 60)
          End With
        End With
        defaultImportGroups.Add(group)

        result = Await MyriadDatabase.ImporterGroupStorage.WriteImporterGroupAsync(group, Nothing)
        If Not result Is Nothing Then If Not silentMode Then If result.FailOrExceptionMessage > "" Then System.Windows.MessageBox.Show(result.FailOrExceptionMessage,
                                                                                                                        GetApplicationTitle,
                                                                                                                        System.Windows.MessageBoxButton.OK,
                                                                                                                        System.Windows.MessageBoxImage.Exclamation)

        'Set up example transport file importer group
        group = New ImporterGroup(MyriadDatabase)
        With group
          .Settings = New GroupSettings
          .GroupName = ImporterGroupResources.ExampleTransportFileImporterGroupText
          .Guid = GetGuidForString(.GroupName)
          .IsEnabled = False
          With .Settings
            .SourceType = GroupSettings.SourceTypeEnum.File
            .SourceFileSelectionType = GroupSettings.SourceFileSelectionTypeEnum.AllFiles
            .FileSourcePath = "c:\MyNewTransportFiles"
            .SourceFilenameExtensions = "zip"
            .PostImportAction = GroupSettings.PostImportActionEnum.DoNothing
            .MoveFileOnFailure = True
            .DestinationMediaRangeType = GroupSettings.DestinationMediaRangeTypeEnum.DefaultFitting
            .DestinationMediaItemType = DestinationTypeEnum.Media
            ' Differs from the media example only in its zip-only extensions and this
            ' transport-file reset flag.
            .ResetTransportFileItemType = True
            .CheckInterval = New TimeSpan(0, 0, 60)
          End With
        End With
        defaultImportGroups.Add(group)

        result = Await MyriadDatabase.ImporterGroupStorage.WriteImporterGroupAsync(group, Nothing)
        If Not result Is Nothing Then If Not silentMode Then If result.FailOrExceptionMessage > "" Then System.Windows.MessageBox.Show(result.FailOrExceptionMessage,
                                                                                                                        GetApplicationTitle,
                                                                                                                        System.Windows.MessageBoxButton.OK,
                                                                                                                        System.Windows.MessageBoxImage.Exclamation)

      End If
      ' Disabled groups are saved in the database but never loaded into Groups, so in the default
      ' branch above every seeded group is dropped here.
      defaultImportGroups.RemoveAll(Function(ByVal group As ImporterGroup) Not group.IsEnabled)
      ' Assigning a new collection always notifies, since a freshly built collection is never
      ' Equal to the old one.
      Groups = New ObjectModel.ObservableCollection(Of ImporterGroup)(defaultImportGroups)

      ' Only the log handler is attached here; the groups are not initialised until StartupAsync
      ' runs.
      For Each g As ImporterGroup In Groups
        AddHandler g.LogItemAdded, AddressOf ImporterGroupLogItemAdded
      Next

      ExitMethod2()
      Return True
    End Function

    ''' <summary>
    ''' Initialises every loaded group, then sets up change detection (a SQL notification without
    ''' Azure storage, Service Bus messaging with it) and finally opens the HTTP listener.
    ''' </summary>
    Public Async Function StartupAsync(silentMode As Boolean) As Task
      For Each g As ImporterGroup In Groups.ToList 'ToList used to avoid collection modified exception in foreach when a group has no
        'media selected and the Groups collection is subsequently updated (which causes foreach enumerator to get confused)
        g.InitialiseGroupAsync(g.GetLogPath(My.Application.LoggingBasePath), silentMode)
      Next

      ' The notification is set up here but started separately by
      ' StartWatchingForSettingsChangesAsync, so that must be called after StartupAsync.
      If Not AzureStorage.IsConnected Then
        'Start up notification checking for Settings changes
        _GroupsChangedNotification = New SqlNotification("AutoImporterGroups", MyriadDatabase.GetDatabaseConnectionString, True)
        Dim p As New List(Of SqlNotification.NotificationParameter) From {
          New SqlNotification.NotificationParameter("@LocationId", MyriadDatabase.LocationId)
          }
        ' The query covers rows for this location and rows whose LocationId is NULL or 0, so
        ' changes to shared groups trigger a reload too.
        _GroupsChangedNotification.SetupNotification("SELECT [LastModifiedDateUtc] FROM [dbo].[ImporterGroups] WHERE (LocationId IS NULL or LocationId=0 or LocationId=@LocationId)", p, True)
      End If

      If AzureStorage.IsConnected Then
        Dim cS As AzureStorage.AzureSettings = AzureStorage.CurrentSettings
        ' The provider is created only once, while none exists; Len returns 0 for a Nothing
        ' endpoint, so a missing endpoint skips messaging entirely.
        If (AzureMessagingProvider Is Nothing) AndAlso Len(cS.ServiceBusEndPoint) > 0 Then
          'Set up live Service Bus messaging to receive app updates
          SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.SoftwarePlugin, Localisation.My.Resources.GeneralResources.ConnectingToEventNotificationProviderEllipsisText)

          ' For location 3 the connection name is AutoImporter3.
          Dim connectionName As String = "AutoImporter" & ToInvariantString(My.Application.SharedSettings.LocationId)
          AzureMessagingProvider = New AzureMethods.AzureMessagingProvider(cS.ServiceBusEndPoint, connectionName)
          Dim res = AzureMessagingProvider.CreateServiceClient
          If res IsNot Nothing AndAlso res.Result Then
            Dim tList As New List(Of TopicStructure)
            Dim dList As New List(Of TopicStructure)
            ' Subscribes to SettingsChanged topic messages, which
            ' _AzureMessagingProvider_NewMessage handles.
            tList.Add(New TopicStructure With {.Topic = TopicStructure.TopicEnum.SettingsChangedMessage})
            dList.Add(New TopicStructure With {.Topic = TopicStructure.TopicEnum.SystemErrorMessage})

            Dim resTopic = Await AzureMessagingProvider.AddTopicAsync(tList, dList)
            Dim success As Boolean = resTopic IsNot Nothing AndAlso resTopic.Result
            ' Registers the StopApplicationMessage queue.
            Await AzureMessagingProvider.AddQueueAsync({New QueueStructure With {
                                                       .Queue = QueueStructure.QueueEnum.StopApplicationMessage}}.ToList, Nothing)
          End If

          ' This completion entry is logged whether or not the service client was created.
          SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.SoftwarePlugin, "Connecting to event notification provider (completed)")
        End If
      End If

      ' The listener's success or failure is not passed back; StartupListener reports it itself.
      StartupListener(_silentMode)

    End Function

    ''' <summary>
    ''' Tears down in order: HTTP listener, each group (shut down then disposed), SQL notification,
    ''' then Azure messaging; Groups keeps its disposed items until LoadSettingsAsync replaces the
    ''' collection.
    ''' </summary>
    Public Async Function ShutdownAsync() As Task
      ShutdownListeners()

      If _Groups IsNot Nothing Then
        For Each g As ImporterGroup In Groups
          g.ShutdownGroup()
          g.Dispose()
        Next
      End If

      If _GroupsChangedNotification IsNot Nothing Then
        _GroupsChangedNotification.StopNotification()
        _GroupsChangedNotification = Nothing
      End If

      ' Disconnect or dispose errors are ignored and the field is always cleared, so the next
      ' StartupAsync creates a fresh provider.
      If AzureMessagingProvider IsNot Nothing Then
        SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.SoftwarePlugin, Localisation.My.Resources.GeneralResources.DisconnectingFromEventNotificationProviderText)

        Try
          Await AzureMessagingProvider.DisconnectAsync
          AzureMessagingProvider.Dispose()
        Catch ex As Exception
        Finally
          AzureMessagingProvider = Nothing
        End Try
      End If
    End Function

    ''' <summary>
    ''' Flags the pending reload at once, waits 1 second, then reloads silently; being an Async Sub,
    ''' the triggering notification does not wait for the reload.
    ''' </summary>
    Private Async Sub _GroupsChangedNotification_NotificationTriggered(sender As SqlNotification, e As System.Data.SqlClient.SqlNotificationEventArgs) Handles _GroupsChangedNotification.NotificationTriggered
      AutomaticSettingReloadPending = True

      'Group configuration changed
      Await Task.Delay(1000)
      Await ReloadSettingsAsync(True)
    End Sub

    ''' <summary>
    ''' Does nothing until StartupAsync has created the notification, which happens only without
    ''' Azure storage.
    ''' </summary>
    Public Async Function StartWatchingForSettingsChangesAsync() As Task
      If _GroupsChangedNotification IsNot Nothing Then
        Await _GroupsChangedNotification.StartNotificationAsync
      End If
    End Function

    ''' <summary>
    ''' Full rebuild of the engine: wait for in-progress checks, shut everything down, then load and
    ''' start again.
    ''' </summary>
    Private Async Function ReloadSettingsAsync(ByVal silentMode As Boolean) As Task
      Const _settingsCheckInterval As Integer = 500

      EnterMethod2()

      If _Groups IsNot Nothing Then
        ' Polls every 500 ms until no group reports a check in progress, so files being imported
        ' are not cut off mid-check; there is no time limit.
        Do While Groups.Any(Function(g) g.CheckingInProgress)
          Await Task.Delay(_settingsCheckInterval)
        Loop

        ' Skipped only when _Groups is Nothing; LoadSettingsAsync and StartupAsync still run.
        Await ShutdownAsync()
      End If

      Await LoadSettingsAsync(silentMode)
      Await StartupAsync(silentMode)
      ' Cleared only after startup has finished, so the flag covers the whole reload.
      AutomaticSettingReloadPending = False

      ExitMethod2()
    End Function

    ''' <summary>
    ''' Ignores messages this process sent itself; each case in the first Select returns, so the
    ''' second Select only sees database, station setting and station attribute changes.
    ''' </summary>
    Private Async Sub _AzureMessagingProvider_NewMessage(sender As IMessagingProvider, e As NewTopicMessageEventArgs) Handles AzureMessagingProvider.NewTopicMessage
      If Not e.IsFromSelf AndAlso TypeOf e?.Message Is Messaging.SettingsChangedMessage Then
        Dim settingsChangedMessage As Messaging.SettingsChangedMessage = CType(e.Message, Messaging.SettingsChangedMessage)
        Select Case settingsChangedMessage.SettingsType
          Case Messaging.SettingsChangedMessage.SettingsTypeEnum.AzureMessagingConfigurationChanged
            _SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.SoftwarePlugin, DatabaseResources.AzureSettingsChangedReloadingSettingsText)
            ' Reconnects to Azure with the current profile; on failure the message is printed in
            ' red and nothing else is reloaded.
            Dim res = Await AzureStorage.ConnectToAzureAsync(True, My.Application.SharedSettings.ProfileName,
                                                                    AzureInfo.GetVaultTenantId, AzureInfo.GetVaultAppId, AzureInfo.GetVaultPassword, True)
            If res Is Nothing OrElse Not res.Result Then
              Console.ForegroundColor = ConsoleColor.Red
              Console.WriteLine(If(res?.FailOrExceptionMessage, ""))
              Console.ResetColor()
              Return
            End If
            Console.WriteLine(DatabaseResources.ReloadingDatabaseSettingsAfterAzureSettingsReloadText)
            ' Only the database settings are reloaded here; the importer groups are left running
            ' as they are.
            Await MyriadDatabase.ReloadSettingsAsync(True)
            Return

          Case Messaging.SettingsChangedMessage.SettingsTypeEnum.Directory
            _SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.SoftwarePlugin, Localisation.My.Resources.GeneralResources.DirectorySettingsChangedReloadingSettingsText)
            ' Directory changes re-read the directory settings after a 2-second delay and then
            ' rebuild all groups, honouring the command-line silent flag.
            AutomaticSettingReloadPending = True
            Await Task.Delay(2000)
            My.Application.DirectoryDatabase?.ReadSettings(True)
            Await ReloadSettingsAsync(My.Application.CmdLineSilent)
            Return

          Case Messaging.SettingsChangedMessage.SettingsTypeEnum.DirectoryForcedReload
            _SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.SoftwarePlugin, ImporterGroupResources.AutoImporterGroupsChangedReloadingSettingsText)
            ' Same as the Directory case but without re-reading the directory settings.
            AutomaticSettingReloadPending = True
            Await Task.Delay(2000)
            Await ReloadSettingsAsync(My.Application.CmdLineSilent)
            Return

        End Select

        Select Case settingsChangedMessage.SettingsType
          Case Messaging.SettingsChangedMessage.SettingsTypeEnum.DatabaseSettingsChanged
            Console.WriteLine(OCPResources.ReceivedServiceNotificationToReloadDatabaseSettingsText,
                              ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                              settingsChangedMessage.ToString)
            Try
              ' A new connection is opened just for this reload and disposed afterwards; any
              ' exception is reported silently and the message is echoed in yellow.
              Using Cn = Await My.Application.MyriadDatabase.GetNewDbConnectionAsync(False)
                If CType(My.Application.MyriadDatabase, MyriadDatabaseBase).DatabaseSettings.LoadSettings(Cn) Then
                  Console.WriteLine(OCPResources.ReloadedDatabaseSettingsValueText,
                                    ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                    settingsChangedMessage.ToString)
                Else
                  Console.ForegroundColor = ConsoleColor.Red
                  Console.WriteLine(OCPResources.FailedToReloadDatabaseSettingsValueText,
                                    ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                    settingsChangedMessage.ToString)
                  Console.ResetColor()
                End If
              End Using
            Catch ex As Exception
              ReportError("reloading Database Settings", ex, True)
              Console.ForegroundColor = ConsoleColor.Yellow
              Console.WriteLine(settingsChangedMessage)
              Console.ResetColor()
            End Try

          Case Messaging.SettingsChangedMessage.SettingsTypeEnum.StationSettingsChanged
            Console.WriteLine(OCPResources.ReceivedServiceNotificationToReloadStationSettingsValueText,
                              ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                              settingsChangedMessage.ToString)
            Try
              ' The message's SettingsReference selects which station settings to refresh; a False
              ' result is printed in red rather than thrown.
              If My.Application.MyriadDatabase.RefreshStationSettings(settingsChangedMessage.SettingsReference, True) Then
                Console.WriteLine(OCPResources.ReloadedStationSettingsValueText,
                                  ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                  settingsChangedMessage.ToString)
              Else
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(OCPResources.FailedToReloadStationSettingsValueText,
                                  ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                  settingsChangedMessage.ToString)
                Console.ResetColor()
              End If
            Catch ex As Exception
              ReportError("reloading Station Settings", ex, True)
              Console.ForegroundColor = ConsoleColor.Yellow
              Console.WriteLine(settingsChangedMessage)
              Console.ResetColor()
            End Try

          Case Messaging.SettingsChangedMessage.SettingsTypeEnum.StationAttributesChanged
            Console.WriteLine(OCPResources.ReceivedServiceNotificationToReloadStationAttributesValueText,
                              ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                              settingsChangedMessage.ToString)
            Try
              ' Re-caches the attributes for every station, whichever station the message refers
              ' to.
              Await CType(My.Application.MyriadDatabase, MyriadDatabaseBase).CacheAllStationAttributesAsync
              Console.WriteLine(OCPResources.ReloadedAllStationAttributesValueText,
                                ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                settingsChangedMessage.ToString)
            Catch ex As Exception
              ReportError("reloading Station Attributes", ex, True)
              Console.ForegroundColor = ConsoleColor.Yellow
              Console.WriteLine(settingsChangedMessage)
              Console.ResetColor()
            End Try
        End Select

      End If
    End Sub

#End Region

  End Class

End Namespace
