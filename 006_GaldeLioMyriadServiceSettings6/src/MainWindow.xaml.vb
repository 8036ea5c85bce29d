' Provides the settings window for one profile of a background management service, selected by
' `My.Application.ProfileName`. On load it starts an unawaited read of database and
' remote-connection details, loads the service settings once, and may open a version-history page.
' Most buttons open a modal dialog on a copy or freshly loaded object and write the result back to
' the profile only when the dialog returns True. Handlers that need the main database open a
' temporary instance and close it afterwards. The three bound properties (`DatabaseSettings`,
' `RemoteServerDetails`, `ServiceSettings`) hold the shared state, and the menu items that start,
' stop and restart the service are refreshed whenever the window is activated.
#Region "Imports statements"

Imports System.ComponentModel
Imports System.IO
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Windows
Imports System.Windows.Threading

Imports GaldeLio.AudioMonitorCore6
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.UI
Imports GaldeLio.MyriadServiceSettings6.My.Resources
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.Hardware
Imports GaldeLio.Publishing6

Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Navigation

#End Region 'Imports statements

''' <summary>
''' Implements `INotifyPropertyChanged` so that the three bound properties push their changes to the
''' XAML bindings through the `PropertyChanged` event.
''' </summary>
Public Class MainWindow : Implements INotifyPropertyChanged

#Region "Fields"

  ''' <summary>
  ''' Created together with this window. Its only use here is the `TrackEvent` call in the
  ''' check-for-updates handler, which is late-bound because the field is declared `As Object`.
  ''' </summary>
  Private ReadOnly _WindowWatcher As Object = New WindowWatcher(Me)

  ''' <summary>
  ''' Backing field for `DatabaseSettings`. It is filled from whichever database was last opened
  ''' successfully by `UpdateFromDatabaseSettingsAsync` or by the database settings dialog.
  ''' </summary>
  Private _DatabaseSettings As DatabaseSettings

  ''' <summary>
  ''' Backing field for `RemoteServerDetails`. It can be Nothing when no cloud-host connection
  ''' exists or the read fails.
  ''' </summary>
  Private _RemoteServerDetails As RemoteDatabaseSettings
  ''' <summary>
  ''' Backing field for `ServiceSettings`, loaded once in `Loaded`. Several handlers read
  ''' `InitialDatabase` and `ProfileName` from it, so it must be set before any button is used.
  ''' </summary>
  Private _ServiceSettings As ManagementServiceSettings

#End Region 'Fields

#Region "Constructors"

  ''' <summary>
  ''' Builds only the designer content; all profile and database loading waits until the `Loaded`
  ''' event.
  ''' </summary>
  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

#End Region 'Constructors

#Region "Methods"

  ''' <summary>
  '''  Notify you are changing a property. You must call this method in the setter of all properties that can be changed, or binding will not be updated.
  ''' </summary>
  ''' <param name="propName"></param>
  Protected Friend Sub NotifyPropertyChanged(propName As String)
    ' The property name must match the bound property exactly, otherwise the binding does not
    ' refresh.
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    EnterMethod()

    ' WPF elements format bound dates and numbers as en-US unless `Language` is set, so this
    ' aligns them with the current thread culture.
    Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

    'Set title of window
    Title = String.Format(ServiceDaemonResources.MyriadManagementServiceSettingsProfileText, My.Application.ProfileName)

    'Read database details from the Settings Profile selected in the cmd shortcut
    If DatabaseSettings Is Nothing Then
      ' This task is not awaited, so `Loaded` goes on to load the service settings and version
      ' history while the database opens. `DatabaseSettings` and `RemoteServerDetails` are filled
      ' later, when the task finishes. It opens the playout startup database, not
      ' `ServiceSettings.InitialDatabase`.
      Call UpdateFromDatabaseSettingsAsync()
    End If

    ' Loads the service settings only when none are set yet, so a second `Loaded` keeps the
    ' existing object and its bindings.
    If ServiceSettings Is Nothing Then

      ServiceSettings = New ManagementServiceSettings
      ServiceSettings.LoadProfile(My.Application.ProfileName)

    End If

    ' Shows the history only if the stored preference allows it; the menu item passes
    ' `forceDisplay:=True` to bypass the preference.
    DisplayVersionHistoryInformation(forceDisplay:=False)

    ExitMethod()

  End Sub

  ''' <summary>
  ''' Closing this window ends the whole application, including any other open windows.
  ''' </summary>
  Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

    Application.Current.Shutdown()

  End Sub

  Private Sub FileExitMenu_Click(sender As Object, e As RoutedEventArgs) Handles FileExitMenu.Click

    Application.Current.Shutdown()

  End Sub

  Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

  End Sub

  Private Sub VersionHistoryMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles VersionHistoryMenuItem.Click

    DisplayVersionHistoryInformation(forceDisplay:=True)

  End Sub

  ''' <summary>
  ''' Decides whether to open the version-history HTML file and, when it does, stores the file's
  ''' last write time. Mode 1 then compares against that stored time next time. Any failure, such as
  ''' an unreadable registry value or settings that cannot be saved, is swallowed so that startup
  ''' never stops here.
  ''' </summary>
  Private Sub DisplayVersionHistoryInformation(forceDisplay As Boolean)

    Dim myriadDocsDirectory As String = My.Application.Info.DirectoryPath + "\Docs"

    Dim versionHistoryFile As String = myriadDocsDirectory + "\" + "MyriadManagementSvc6VersionHistory.html"

    Try

      ' Read before the decision because it is used twice: in the mode 1 comparison and as the
      ' value saved after display.
      Dim lastWriteUtc As Date = System.IO.File.GetLastWriteTimeUtc(versionHistoryFile)

      'Get the user's wishes on whether or not to display the html file containing the latest information on updates
      Dim displayVersionHistory As Boolean = forceDisplay
      ' A forced request skips the stored preference entirely.
      If Not displayVersionHistory Then
        ' The DWORD defaults to 1 when absent. Value 0 never shows the page, 1 shows it only when
        ' the file has changed, and 2 always shows it. Any other value leaves
        ' `displayVersionHistory` False.
        Select Case BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, SharedSettings.SharedHkcuRegistryKeyBase, "ShowVersionHistoryOnStartup", 1)
          Case 0    'Never display version information
            displayVersionHistory = False
          Case 1    'Display when html information has changed
            'If the date of the html file is different to the date the html file is displayed then display it again
            Dim lastWriteYouCaredAboutUtc As Date = System.DateTime.SpecifyKind(My.Settings.LastVersionInformationDateUtc, System.DateTimeKind.Utc)
            ' A 2-second tolerance absorbs small timestamp differences. For a stored time T, a
            ' file written at T+1s is not shown, while a file written at T+3s is.
            If lastWriteUtc > lastWriteYouCaredAboutUtc.AddSeconds(2) Then
              displayVersionHistory = True
            End If
          Case 2    'Display version history on startup

            displayVersionHistory = True

        End Select
      End If

      If displayVersionHistory Then

        Try
          ' A launch failure is ignored; the time below is still recorded, so mode 1 won't retry
          ' until the file changes again.
          Process.Start(versionHistoryFile)

        Catch ex As Exception
        End Try

        ' Saving the file's own time, not the current time, makes the mode 1 check compare file
        ' time with file time.
        My.Settings.LastVersionInformationDateUtc = lastWriteUtc

        My.Settings.Save()

      End If

    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Edits hardware settings on copies. The live playout settings are replaced and saved only when
  ''' the dialog returns True, so Cancel leaves them untouched.
  ''' </summary>
  Private Sub HardwareSettingsButton_Click(sender As Object, e As RoutedEventArgs) Handles HardwareSettingsButton.Click

    Dim hardwareSettingsForm = New HardwareSettingsWindow With {
      .Owner = Me
    }

    Dim hwDeviceConns = My.Application.PlayoutSettings.HardwareDeviceConnections
    For nextDeviceIdx As Integer = 0 To hwDeviceConns.Count - 1
      ' Each device is copied with `GetCopy` and wrapped with its list position, so edits in the
      ' dialog do not reach the live collection.
      hardwareSettingsForm.DeviceConnections.Add(New DeviceConnectionViewModel(nextDeviceIdx, hwDeviceConns(nextDeviceIdx).GetCopy))
    Next

    For nextLineAdmnIdx As Integer = 0 To My.Application.PlayoutSettings.HardwareLineAssignments.Count - 1
      ' Line assignments are copied too, for the same reason.
      hardwareSettingsForm.LineAssignments.Add(HardwareManager.GetCopyOfLineAssignment(My.Application.PlayoutSettings.HardwareLineAssignments(nextLineAdmnIdx)))
    Next

    ' `ShowDialog` returns a nullable Boolean; in the comparison below, both Nothing and False
    ' count as cancel.
    Dim result As Boolean? = hardwareSettingsForm.ShowDialog

    If result = True Then

      ' The lists are cleared and rebuilt in dialog order, so each device's key becomes its new
      ' position. For example, deleting the first of three devices leaves keys 0 and 1.
      My.Application.PlayoutSettings.HardwareDeviceConnections.Clear()

      For nextDeviceIdx As Integer = 0 To hardwareSettingsForm.DeviceConnections.Count - 1
        My.Application.PlayoutSettings.HardwareDeviceConnections.Add(nextDeviceIdx, hardwareSettingsForm.DeviceConnections(nextDeviceIdx).DeviceConnection)
      Next

      My.Application.PlayoutSettings.HardwareLineAssignments.Clear()

      For nextIndex As Integer = 0 To hardwareSettingsForm.LineAssignments.Count - 1
        My.Application.PlayoutSettings.HardwareLineAssignments.Add(hardwareSettingsForm.LineAssignments(nextIndex))
      Next

      'Save the settings for this profile
      My.Application.PlayoutSettings.SaveProfile()

    End If

    ' `ShowDialog` has already returned here; `Close` and the Nothing assignment only release the
    ' dialog.
    hardwareSettingsForm.Close()
    hardwareSettingsForm = Nothing

  End Sub

  Private Sub MediaEngineSettingsButton_Click(sender As Object, e As RoutedEventArgs) Handles MediaEngineSettingsButton.Click

    Dim params As New MediaEngineSettingsWindow.SettingsWindowParams
    ' Playout installations open the media engine settings as the `RecorderClient` app type; every
    ' other software type uses the other enum value.
    Dim mediaEngineApp = If(My.Application.SoftwareType = LocationInfo.SoftwareTypeEnum.Playout, MediaEngineSettings.LoadProfileAppTypeEnum.RecorderClient, MediaEngineSettings.LoadProfileAppTypeEnum.Myriad)
    Dim settingsWindow As Window = New MediaEngineSettingsWindow(mediaEngineApp, params, My.Application.ProfileName, "")
    settingsWindow.Owner = Me
    ' The dialog result is not used here; nothing in this handler writes settings afterwards.
    Dim result As Boolean? = settingsWindow.ShowDialog

  End Sub

  Private Sub PlayoutLicenseButton_Click(sender As Object, e As RoutedEventArgs) Handles PlayoutLicenseButton.Click

    ' Shows the current license with the application's license manager and app details.
    Dim playoutLicenseWindow = New LicenseDetailsWindow(My.Application.LicenseManager, My.Application.LicensedAppDetails) With {
      .Owner = Me
    }

    playoutLicenseWindow.ShowDialog()

    ' After the dialog, an expired license ends the application with exit code 97.
    ' `ExitInProgress` is set before `Shutdown` is called. The null-conditional guards against a
    ' missing application or license manager.
    If My.Application?.LicenseManager IsNot Nothing Then
      If My.Application.LicenseManager.LicenseType = Licensing6.LicenseManager.LicenseTypeEnum.Expired Then
        My.Application.ExitInProgress = True
        Application.Current.Shutdown(97)
      End If
    End If

  End Sub

#End Region 'Methods

#Region "Databinding Methods"

  ''' <summary>
  ''' The setter assigns and notifies only when the value differs by the type's `Equals`. When the
  ''' field is Nothing it always assigns and raises, even if the new value is also Nothing.
  ''' </summary>
  Public Property DatabaseSettings As DatabaseSettings
    Get
      Return _DatabaseSettings
    End Get
    Set
      If _DatabaseSettings Is Nothing OrElse Not _DatabaseSettings.Equals(Value) Then
        _DatabaseSettings = Value

        NotifyPropertyChanged("DatabaseSettings")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Same change-only rule as `DatabaseSettings`. The remote details dialog and
  ''' `UpdateFromDatabaseSettingsAsync` both set it.
  ''' </summary>
  Public Property RemoteServerDetails As RemoteDatabaseSettings

    Get
      Return _RemoteServerDetails
    End Get
    Set
      If _RemoteServerDetails Is Nothing OrElse Not _RemoteServerDetails.Equals(Value) Then
        _RemoteServerDetails = Value
        NotifyPropertyChanged("RemoteServerDetails")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Same change-only rule. The settings button reloads this object in place rather than replacing
  ''' it, so it does not pass through this setter.
  ''' </summary>
  Public Property ServiceSettings As ManagementServiceSettings

    Get
      Return _ServiceSettings
    End Get
    Set
      If _ServiceSettings Is Nothing OrElse Not _ServiceSettings.Equals(Value) Then
        _ServiceSettings = Value
        NotifyPropertyChanged("ServiceSettings")
      End If
    End Set
  End Property

#End Region 'Databinding Methods

#Region "Events"

  ''' <summary>
  ''' Enables only the menu actions that fit the service's current state. Stopped allows Start,
  ''' Running allows Stop and Restart, and pending or paused states allow none. If reading the
  ''' status throws, for example because the service is not installed, all three are disabled.
  ''' </summary>
  Private Sub UpdateManagementServiceStatus()

    'Check state of Management Service
    Try

      ' A new controller is created on each call, so `Status` reflects the state at this moment
      ' rather than a cached value.
      Dim mscService As New ServiceController("MyriadManagementService6")

      Select Case mscService.Status
        Case ServiceControllerStatus.Stopped

          StartManagementServiceMenuItem.IsEnabled = True
          RestartManagementServiceMenuItem.IsEnabled = False
          StopManagementServiceMenuItem.IsEnabled = False

        Case ServiceControllerStatus.Running

          StartManagementServiceMenuItem.IsEnabled = False
          RestartManagementServiceMenuItem.IsEnabled = (mscService.Status = ServiceControllerStatus.Running)
          StopManagementServiceMenuItem.IsEnabled = True

        Case Else

          StartManagementServiceMenuItem.IsEnabled = False
          RestartManagementServiceMenuItem.IsEnabled = False
          StopManagementServiceMenuItem.IsEnabled = False

      End Select

    Catch ex As Exception

      StartManagementServiceMenuItem.IsEnabled = False
      RestartManagementServiceMenuItem.IsEnabled = False
      StopManagementServiceMenuItem.IsEnabled = False

    End Try

  End Sub

#End Region 'Events

  ''' <summary>
  ''' Refreshing on every activation picks up service changes made outside this window, for example
  ''' in the Windows services console.
  ''' </summary>
  Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    UpdateManagementServiceStatus()

  End Sub

  ''' <summary>
  ''' Edits a freshly loaded copy of the service settings. On True the copy is saved to the profile,
  ''' and the bound object reloads from the same profile so its values match what was saved.
  ''' </summary>
  Private Sub ManagementServiceSettingsButton_Click(sender As Object, e As RoutedEventArgs) Handles ManagementServiceSettingsButton.Click

    Dim managementServiceSettingsForm = New ManagementServiceSettingsWindow(My.Application.SharedSettings) With {
      .Owner = Me
    }

    Dim svcSettings As New ManagementServiceSettings

    ' Loads from the bound settings' profile name, so `ServiceSettings` must already be set in
    ' `Loaded`.
    svcSettings.LoadProfile(ServiceSettings.ProfileName)

    managementServiceSettingsForm.ServiceSettings = svcSettings

    Dim result As Boolean? = managementServiceSettingsForm.ShowDialog

    If result = True Then

      svcSettings.SaveProfile()

      ' A reload in place keeps the same object reference, so bindings and other handlers holding
      ' it see the saved values.
      ServiceSettings.LoadProfile(ServiceSettings.ProfileName)

    End If

  End Sub

  Private Sub OpenTunnelStatusMenuItem_Click(sender As Object, e As RadRoutedEventArgs) Handles OpenTunnelStatusMenuItem.Click

    ' The page address depends on `StartResDaemon`. If the browser cannot be started, a message
    ' shows the address so the user can open it by hand.
    Dim defaultWebPage As String = "http://localhost:6016/"
    Try
      If ServiceSettings.StartResDaemon Then
        defaultWebPage = "http://localhost:6015/"
      End If
      Process.Start(defaultWebPage)
    Catch ex As Exception
      MessageBox.Show(String.Format(GeneralResources.OpenWebBrowserNavigateTo0Text, defaultWebPage), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Try

  End Sub

  ''' <summary>
  ''' Needs a database chosen in the service settings. It opens that database temporarily, shows its
  ''' settings dialog, and publishes the settings on OK. It then closes the database and refreshes
  ''' through `UpdateFromDatabaseSettingsAsync`. That refresh reads the playout startup database, so
  ''' its result is what `DatabaseSettings` finally holds when it opens.
  ''' </summary>
  Private Async Sub DatabaseSettingsButton_Click(sender As Object, e As RoutedEventArgs) Handles DatabaseSettingsButton.Click

    If Not String.IsNullOrWhiteSpace(ServiceSettings.InitialDatabase) Then

      Dim newMyriadDB As New MyriadDatabase(Nothing, My.Application.SharedSettings.FileLocations, Nothing)
      ' Both names refer to the same database object.
      Dim updatedDatabaseSettings = newMyriadDB

      ' The `Using` block disposes the wait cursor even when `Exit Sub` leaves early after a
      ' failed open.
      Using Cursor As New WaitCursor

        Dim result As Boolean = Await updatedDatabaseSettings.OpenDatabaseAsync(ServiceSettings.InitialDatabase,
                                                                          My.Application.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString,
                                                                          New OpenDatabaseParams(True, False))

        ' On a failed open the handler ends without showing the settings dialog.
        If Not result Then
          Exit Sub
        End If

      End Using

      'Display database settings
      Dim databaseSettingsOK As Boolean = Await DbCoreUIShared.DisplayDatabaseSettingsAsync(newMyriadDB, Nothing, Nothing, False, True)

      If databaseSettingsOK Then
        DatabaseSettings = updatedDatabaseSettings.DatabaseSettings
        ' Commands whose `CanExecute` depends on the database settings are re-queried after the
        ' change.
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
      End If

      updatedDatabaseSettings.CloseDatabase()

      Await UpdateFromDatabaseSettingsAsync()

      updatedDatabaseSettings = Nothing

    Else

      MessageBox.Show(ServiceDaemonResources.MustSelectDatabaseToUseInManagementServiceSettingsWindowText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)

    End If

  End Sub

  ''' <summary>
  ''' After the playout settings dialog returns True, the user is told a restart is needed. The new
  ''' debug mode is then applied to this process and each library. Playout and shared settings are
  ''' reloaded into new objects that replace the application's, and the database-derived properties
  ''' are refreshed, since the startup database or SQL connection may have changed.
  ''' </summary>
  Private Async Sub PlayoutSettingsButton_Click(sender As Object, e As RoutedEventArgs) Handles PlayoutSettingsButton.Click

    Dim playoutSettingsForm = New PlayoutSettingsWindow(My.Application.PlayoutSettings.ProfileName, PlayoutSettingsWindow.DisplaySettingsFlags.Normal) With {
      .Owner = Me
    }

    Dim result As Boolean? = playoutSettingsForm.ShowDialog

    If result = True Then

      MessageBox.Show(DatabaseResources.NeedToRestartMyriadForChangesToTakeEffectText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)

      'Apply the new debug modes to this application and its libraries
      ___BRDebug.DebugMode = CType(playoutSettingsForm.DebugMode, DebugMode)
      ' `SharedConfig` is updated before the library calls below, because each library receives
      ' this same config object.
      ___BRDebug.SharedConfig.ForceDebugMode = CType(playoutSettingsForm.DebugMode, DebugMode)
      ___BRDebug.SharedConfig.AsynchronousWriteMode = playoutSettingsForm.DebugAsynchronousWriteMode
      ___BRDebug.Append("Updating library debug modes", DebugMode.Verbose, DebugIndent.None)
      CommonShared.SetDebugMode(___BRDebug.SharedConfig)
      CommonUIShared.SetDebugMode(___BRDebug.SharedConfig)
      DirectoryUIShared.SetDebugMode(___BRDebug.SharedConfig)
      MediaEngCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)
      DbCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)
      PlayoutCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)
      AudioMonitorShared.SetDebugMode(___BRDebug.SharedConfig)
      PublisherCoreShared.SetDebugMode(___BRDebug.SharedConfig)

      'Reload the settings for this profile
      Dim newPlayoutSettings As New PlayoutSettings(My.Application.SoftwareType)
      newPlayoutSettings.LoadProfile(My.Application.ProfileName, True)
      ' Replaces the reference rather than reloading it in place; code that kept the old object
      ' still sees the old values.
      My.Application.PlayoutSettings = newPlayoutSettings

      Dim newSharedSettings As New SharedSettings
      newSharedSettings.LoadProfile(My.Application.ProfileName, True, SharedSettings.LoadProfileReportingLevelFlags.ReportErrors)
      My.Application.SharedSettings = newSharedSettings

      ' Must come after `SharedSettings` is replaced, because the refresh builds its database from
      ' the new file locations and connection string.
      Await UpdateFromDatabaseSettingsAsync()

      playoutSettingsForm = Nothing

    End If

  End Sub

  Private Async Sub CheckForUpdatesButton_Click(sender As Object, e As RoutedEventArgs) Handles CheckForUpdatesButton.Click

    ' Late-bound call on the watcher object; it records the request before the check starts.
    _WindowWatcher.TrackEvent("CheckForUpdates")

    Try

      ' Any failure in the update check is swallowed so the click handler never throws.
      Await My.Application.SparkleHandler.CheckForUpdatesAtUserRequest(False)

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Makes sure an account with login name "Administrator" exists, then lets the user set its
  ''' password. The directory database is created with a default directory if missing. A missing
  ''' account is created with login allowed and placed in the first security group named "Admin", if
  ''' one exists.
  ''' </summary>
  Private Async Sub SetAdministratorPasswordMenuitem_Click(sender As Object, e As RadRoutedEventArgs) Handles SetAdministratorPasswordMenuItem.Click

    Dim directoryDB As New DirectoryDatabase(My.Application.ProductInfo)

    'Open the directory database
    directoryDB.LoadProfile(My.Application.ProfileName, False)

    'Get database connection settings
    directoryDB.SqlConnectionSettings = My.Application.SharedSettings.FileLocations.SqlConnectionSettings

    ' If the open fails, the handler skips to closing the directory database.
    If Await directoryDB.OpenDatabaseAsync(directoryDB.DatabaseName, DirectoryDatabase.AutoCreateEnum.CreateDefaultDirectory, False) Then

      Dim administrator As Contact = Await directoryDB.ReadContactByLoginNameAsync("Administrator", False)

      If administrator Is Nothing Then

        administrator = New MyriadUser With {
          .Name = "Administrator",
          .LoginName = "Administrator",
          .AllowLogin = True
        }

        Dim securityGroups As List(Of SecurityGroup) = Await directoryDB.ReadSecurityGroupsByNameAsync("Admin", True)

        If securityGroups IsNot Nothing AndAlso securityGroups.Any Then

          ' `Any` was checked first, so `FirstOrDefault` cannot return Nothing here.
          administrator.SecurityGroup = securityGroups.FirstOrDefault.Reference

        End If

        ' If the new account cannot be written, no password prompt is shown.
        If Not Await directoryDB.WriteContactAsync(administrator, False) Then

          Exit Sub

        End If

      End If

      ' The directory's own setting decides whether an empty password is accepted.
      Dim dlgEditPassword = New EditPasswordWindow With {
        .WindowStartupLocation = WindowStartupLocation.CenterScreen,
        .AllowBlankPasswords = directoryDB.DirectorySettings.AllowBlankPasswords,
        .PromptCaption = DatabaseResources.PasswordForAdministratorAccountPromptText
      }

      Dim result As Boolean? = dlgEditPassword.ShowDialog

      If result = True Then

        Try

          Dim passwordChanged As Boolean = Await directoryDB.ChangeUserPasswordAsync(administrator.Reference, dlgEditPassword.NewPasswordBox.Password, True, True)

          ' Success and failure each get a message; an exception goes to `ReportError` instead,
          ' without rethrowing.
          If passwordChanged Then
            MessageBox.Show(DatabaseResources.PasswordForAdministratorAccountHasBeenChangedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
          Else
            MessageBox.Show(DatabaseResources.PasswordForAdministratorAccountWasNotChangedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
          End If

        Catch ex As Exception

          ReportError(DatabaseResources.ChangingThePasswordForTheAdministratorAccountErrorText, ex, False)

        End Try

      End If

    End If

    Await directoryDB.CloseDatabaseAsync(False)

  End Sub

  ''' <summary>
  ''' Needs a database chosen in the service settings, and that database must have remote playout
  ''' connection enabled. It reads the first cloud-host connection, or starts a blank one if none
  ''' exist. It shows the remote details dialog on that object and publishes it to
  ''' `RemoteServerDetails` on OK.
  ''' </summary>
  Private Async Sub RemoteSystemDetailsButton_Click(sender As Object, e As RoutedEventArgs) Handles RemoteSystemDetailsButton.Click

    If Not String.IsNullOrWhiteSpace(ServiceSettings.InitialDatabase) Then

      Dim newMyriadDB As New MyriadDatabase(Nothing, My.Application.SharedSettings.FileLocations, Nothing)
      Dim updatedDatabaseSettings = newMyriadDB

      Using Cursor As New WaitCursor

        Dim result As Boolean = Await updatedDatabaseSettings.OpenDatabaseAsync(ServiceSettings.InitialDatabase,
                                                                          My.Application.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString,
                                                                          New OpenDatabaseParams(True, False))

        If Not result Then
          Exit Sub
        End If

      End Using

      If newMyriadDB.DatabaseSettings.Remote.ConnectToRemotePlayout Then

        Dim executeResult = Await newMyriadDB.ReadDatabaseConnectionsAsync(Of RemoteDatabaseSettings)(ConnectionTypeEnum.CloudHost, True)

        ' String comparison treats Nothing as "", so a missing result or empty message takes the
        ' Else branch; only non-empty text is shown.
        If executeResult?.FailOrExceptionMessage > "" Then
          MessageBox.Show($"{executeResult.FailOrExceptionMessage}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
        Else

          ' A Nothing result or an empty list both lead to a new blank settings object, so the
          ' dialog can create the first connection.
          Dim remoteSystem = executeResult?.Result?.FirstOrDefault
          If remoteSystem Is Nothing Then
            remoteSystem = New RemoteDatabaseSettings
          End If

          Dim remoteSystemDetailsForm = New RemoteSystemDetailsWindow(newMyriadDB, Nothing, remoteSystem, Nothing) With {
            .Owner = Me
          }

          ' The dialog edits `remoteSystem` in place; on OK the same object is assigned to the
          ' bound property.
          Dim serverDetailsOK As Boolean = remoteSystemDetailsForm.ShowDialog

          If serverDetailsOK Then
            RemoteServerDetails = remoteSystem
          End If

        End If

      Else

        MessageBox.Show(ReplicationResources.NeedToEnableDatabaseSettingsOptionToAllowReplicationText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)

      End If

      ' Reached on every path after a successful open, including the warning branches.
      updatedDatabaseSettings.CloseDatabase()
      updatedDatabaseSettings = Nothing

    Else

      MessageBox.Show(ServiceDaemonResources.MustSelectDatabaseToUseInManagementServiceSettingsWindowText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)

    End If

  End Sub

  ''' <summary>
  ''' Opens the database named in the playout startup settings and copies its settings and first
  ''' cloud-host connection into the bound properties. If the open fails it returns early and leaves
  ''' both properties unchanged. `RemoteServerDetails` becomes Nothing when the connection read
  ''' returns no result or an empty list.
  ''' </summary>
  Private Async Function UpdateFromDatabaseSettingsAsync() As Task

    Dim newMyriadDB As New MyriadDatabase(Nothing, My.Application.SharedSettings.FileLocations, Nothing)

    Using Cursor As New WaitCursor

      Dim result As Boolean = Await newMyriadDB.OpenDatabaseAsync(My.Application.PlayoutSettings.Startup.InitialDatabase,
                                                                        My.Application.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString,
                                                                        New OpenDatabaseParams(True, False))

      If Not result Then
        Exit Function
      End If

    End Using

    DatabaseSettings = newMyriadDB.DatabaseSettings

    ' The null-conditionals turn a Nothing result or empty list into Nothing instead of throwing.
    RemoteServerDetails = (Await newMyriadDB.ReadDatabaseConnectionsAsync(Of RemoteDatabaseSettings)(ConnectionTypeEnum.CloudHost, True))?.Result?.FirstOrDefault

    newMyriadDB.CloseDatabase()
    newMyriadDB = Nothing

  End Function

  ''' <summary>
  ''' Needs a database chosen in the service settings. It logs into the directory, remembering the
  ''' login name, and opens the main database. It offers to create example replication tasks when
  ''' none exist, then shows the scheduled-tasks editor. `Finally` closes the main database and logs
  ''' out of the directory on every path after the directory opens.
  ''' </summary>
  Private Async Sub MyriadTasksButton_Click(sender As Object, e As RoutedEventArgs) Handles MyriadTasksButton.Click

    Dim directoryDB As DirectoryDatabase

    If Not String.IsNullOrWhiteSpace(ServiceSettings.InitialDatabase) Then

      directoryDB = New DirectoryDatabase(My.Application.ProductInfo)

      'Open the directory database
      directoryDB.LoadProfile(My.Application.ProfileName, False)

      'Get database connection settings
      directoryDB.SqlConnectionSettings = My.Application.SharedSettings.FileLocations.SqlConnectionSettings

      If Await directoryDB.OpenDatabaseAsync(directoryDB.DatabaseName, DirectoryDatabase.AutoCreateEnum.CreateDefaultDirectory, False) Then

        Dim MyriadDB As MyriadDatabase = Nothing

        Try

          Dim loginUser As MyriadUser

          ' The last successful login name is passed in, and the tasks editor opens only if login
          ' succeeds.
          If Await DirectoryUIMethods.LoginAsync(directoryDB, Me, False, My.Settings.LastLoginName, False) Then

            'Record the user name used for logging in
            loginUser = New MyriadUser
            ' The current user is cloned into a separate object, which is the one handed to the
            ' tasks editor.
            directoryDB.CurrentUser.CloneInto(loginUser)
            My.Settings.LastLoginName = loginUser.LoginName
            ' Failing to save the remembered login name does not stop the handler.
            Try
              My.Settings.Save()
            Catch ex As Exception
            End Try

            MyriadDB = New MyriadDatabase(Nothing, My.Application.SharedSettings.FileLocations, Nothing)

            Using Cursor As New WaitCursor

              Dim result As Boolean = Await MyriadDB.OpenDatabaseAsync(ServiceSettings.InitialDatabase,
                                                                        My.Application.SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString,
                                                                        New OpenDatabaseParams(True, False))

              If Not result Then
                ' Exiting inside `Try` still runs `Finally`, so the directory is logged out and
                ' closed.
                Exit Sub
              End If

            End Using

            Dim executeResult As ObjectResult(Of List(Of MyriadTaskInfo)) = Await MyriadDB.MyriadTasksStorage.ReadAllMyriadTasksAsync(New MyriadTaskStorage.ReadAllTaskParams)
            ' `AndAlso` short-circuits, so the prompt appears only when the task read succeeded
            ' and no task has type "CLReplicateMyriadTask". Yes is the default button.
            If executeResult?.Result IsNot Nothing AndAlso Not executeResult.Result.Any(Function(info) info.TaskType = "CLReplicateMyriadTask") AndAlso
               MessageBox.Show(TaskResources.ExampleReplicationTasksCreatedPromptText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then

              Dim resultBool = Await MyriadDB.MyriadTasksStorage.CreateExampleReplicationTasksAsync(False)

              If resultBool?.FailOrExceptionMessage > "" Then
                MessageBox.Show($"{resultBool.FailOrExceptionMessage}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
              End If

            End If

            Dim MyriadTasksForm = New EditScheduledMyriadTasksWindow(MyriadDB, loginUser, directoryDB) With {
              .Owner = Me
            }

            Dim tasksOK = MyriadTasksForm.ShowDialog

          End If

        Catch ex As Exception
          ReportError(ServiceDaemonResources.DisplayingTheMyriadScheduledTasksErrorText, ex, False)

        Finally

          ' `MyriadDB` stays Nothing when login failed, so it is closed only if it was created.
          If MyriadDB IsNot Nothing Then
            MyriadDB.CloseDatabase()
          End If

          If directoryDB IsNot Nothing Then
            ' Logout and close run on a thread-pool task that is not awaited, so the handler
            ' returns without waiting for them.
            Task.Run(
              Async Function()
                Await directoryDB?.LogoutAsync()
                Await directoryDB.CloseDatabaseAsync(False)
              End Function)
          End If

        End Try

      End If

    Else

      MessageBox.Show(ServiceDaemonResources.MustSelectDatabaseToUseInManagementServiceSettingsWindowText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)

    End If

  End Sub

  Private Async Sub StartManagementServiceMenuItem_Click(sender As Object, e As RadRoutedEventArgs) Handles StartManagementServiceMenuItem.Click

    ' Yielding first lets the dispatcher finish pending UI work, such as closing the menu, before
    ' the continuation resumes on the UI thread.
    Await Task.Yield()

    Using Cursor As New WaitCursor

      ' Starts the service for the current profile and waits within the given timeout. The menu
      ' states are refreshed afterwards, whatever the outcome.
      Await ServiceMethods.StartServiceAsync("MyriadManagementService6", 30000, False, My.Application.ProfileName)

      UpdateManagementServiceStatus()

    End Using

  End Sub

  Private Async Sub StopManagementServiceMenuItem_Click(sender As Object, e As RadRoutedEventArgs) Handles StopManagementServiceMenuItem.Click

    Await Task.Yield()

    Using Cursor As New WaitCursor

      ' Unlike start and restart, stopping is a synchronous call, so the UI thread waits here
      ' under the wait cursor.
      ServiceMethods.StopService("MyriadManagementService6", 30000, False)

      UpdateManagementServiceStatus()

    End Using

  End Sub

  Private Async Sub RestartManagementServiceMenuItem_Click(sender As Object, e As RadRoutedEventArgs) Handles RestartManagementServiceMenuItem.Click

    Await Task.Yield()

    Using Cursor As New WaitCursor

      ' Restarts the service for the current profile, then refreshes the menu states to match the
      ' new state.
      Await ServiceMethods.RestartServiceAsync("MyriadManagementService6", 30000, False, My.Application.ProfileName)

      UpdateManagementServiceStatus()

    End Using

  End Sub

#Region "INotifyPropertyChanged Implementation"

  ''' <summary>
  ''' Raised only through `NotifyPropertyChanged`, which the three bound property setters call when
  ''' their value changes.
  ''' </summary>
  Public Event PropertyChanged As PropertyChangedEventHandler _
    Implements INotifyPropertyChanged.PropertyChanged

#End Region 'INotifyPropertyChanged Implementation

End Class
