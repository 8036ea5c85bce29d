' Builds the monitor display from the saved monitor settings: an optional audio monitor plus
' connections for playout, RES, an optional secondary RES and the management service. Each object
' is stored both in this window's bindable properties and in the matching My.Application members,
' so bindings and other code share one instance. LoadDisplayAsync runs on a worker thread when the
' window loads and again after the settings dialog is accepted. Each run shuts down the previous
' objects before it builds new ones. Closing the window shuts the connections down and ends the
' application.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.Web.Http
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutMonitor6.My.Resources
Imports GaldeLio.MyriadPlayoutMonitor6.Connections
Imports GaldeLio.MyriadRemote6.Core
Imports System.ComponentModel
Imports System.Net.Http.Formatting
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class MainWindow
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Every property setter below calls this, but only when its value changes, so bound tiles
    ''' refresh only on a real change.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _MonitorSettings As Monitor.Settings
    Public Property MonitorSettings As Monitor.Settings
        Set(value As Monitor.Settings)
            ' An unset field always takes the new value and notifies, even when that value is also
            ' Nothing. Otherwise the property notifies only when Equals reports a different
            ' object. The same pattern is repeated in each connection property below.
            If _MonitorSettings Is Nothing OrElse Not _MonitorSettings.Equals(value) Then
                _MonitorSettings = value
                NotifyPropertyChanged("MonitorSettings")
            End If
        End Set
        Get
            Return _MonitorSettings
        End Get
    End Property

    Private ReadOnly _WindowWatcher As New WindowWatcher(Me, False)

    ''' <summary>
    ''' The audio tile is stopped through DispatchService because it is a UI element and this method
    ''' can run on a worker thread. The null-conditional calls let this run before the first load,
    ''' and when the secondary RES connection was never created.
    ''' </summary>
    Private Sub UnloadApplicationConnections()
        DispatchService.Invoke(Sub()
                                   AudioMonitorView?.StopTile(True)
                               End Sub)

        PlayoutApplicationConnection?.Shutdown()
        ResApplicationConnection?.Shutdown()
        SecondaryResApplicationConnection?.Shutdown()
        ManagementServiceApplication?.Shutdown()
    End Sub


    ''' <summary>
    ''' The background hook is only installed when the Telerik theme is dark, and only once the
    ''' window has a native source.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        If TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a worker thread, so UI work goes through DispatchService. The order is: unload the
    ''' old objects, read the settings, rebuild the audio monitor, create every connection, and then
    ''' start the connections.
    ''' </summary>
    Private Async Function LoadDisplayAsync() As Task
        'Unload any existing connections
        UnloadApplicationConnections()

        'Get new settings
        MonitorSettings = My.Application.MonitorSettings

        'Start the Audio Monitor
        DispatchService.Invoke(Sub()
                                   ' The old monitor is cleared from the view, the window and
                                   ' My.Application before the settings are checked. A disabled
                                   ' audio monitor therefore leaves all three references as
                                   ' Nothing.
                                   AudioMonitorView.StopTile(True)
                                   AudioMonitorView.AudioMonitor = Nothing
                                   AudioMonitor = Nothing
                                   My.Application.AudioMonitor = Nothing

                                   If MonitorSettings.IsAudioMonitorEnabled Then

                                       Dim AudioMonitorSettings = MonitorSettings.AudioMonitorSettings

                                       ' The source type picks the concrete monitor class. A
                                       ' source type not listed here leaves AudioMonitor as
                                       ' Nothing.
                                       Select Case AudioMonitorSettings.Source.SourceType
                                           Case AudioMonitorCore6.AudioMonitorSource.SourceTypeEnum.LineIn
                                               AudioMonitor = New AudioMonitorCore6.AudioMonitorLineIn(AudioMonitorSettings)
                                           Case AudioMonitorCore6.AudioMonitorSource.SourceTypeEnum.LoopbackCapture
                                               AudioMonitor = New AudioMonitorCore6.AudioMonitorLoopbackCapture(AudioMonitorSettings)
                                           Case AudioMonitorCore6.AudioMonitorSource.SourceTypeEnum.RemoteTCPStream
                                               AudioMonitor = New AudioMonitorCore6.AudioMonitorRemoteTCP(AudioMonitorSettings)
                                       End Select

                                       My.Application.AudioMonitor = AudioMonitor

                                       AudioMonitorView.AudioMonitor = AudioMonitor
                                       AudioMonitorView.StartTile()
                                   End If
                               End Sub)

        'Create the Playout Application
        Dim NewPlayoutConnection = New PlayoutApplicationConnection(MonitorSettings.PlayoutConnectionSettings) With {
            .ApplicationCaption = DatabaseResources.PlayoutText
        }
        ' The connection is published to My.Application before the window property is set, so both
        ' hold the same instance before startup begins.
        My.Application.PlayoutApplicationConnection = NewPlayoutConnection
        PlayoutApplicationConnection = NewPlayoutConnection

        'Create the RES Application
        Dim NewResConnection = New ResApplicationConnection(MonitorSettings.ResConnectionSettings) With {
            .ApplicationCaption = RemoteResources.RemoteAccessText
        }
        My.Application.ResApplicationConnection = NewResConnection
        ResApplicationConnection = NewResConnection

        'Create the Secondary RES Application
        If MonitorSettings.SecondaryResConnectionSettings.IsEnabled Then
            Dim NewSecondaryResConnection = New ResApplicationConnection(MonitorSettings.SecondaryResConnectionSettings) With {
                .ApplicationCaption = RemoteResources.RemoteAccess2Text
            }
            My.Application.SecondaryResApplicationConnection = NewSecondaryResConnection
            SecondaryResApplicationConnection = NewSecondaryResConnection
        Else
            ' Clearing the window property when the secondary RES connection is disabled drops an
            ' instance left from an earlier load. It also makes the startup step below skip it.
            SecondaryResApplicationConnection = Nothing
        End If


        'Create the Playout Monitor Windows Service Application
        Dim NewManagementServiceConnection = New PlayoutServiceApplicationConnection(MonitorSettings.ManagementServiceConnectionSettings) With {
                .ApplicationCaption = ServiceDaemonResources.ManagementServiceMenuText
            }
        My.Application.ManagementServiceApplication = NewManagementServiceConnection
        ManagementServiceApplication = NewManagementServiceConnection

        'Start the connections
        Await PlayoutApplicationConnection.StartupAsync
        ' The startups are awaited one after another, so each connection starts only after the
        ' previous one has finished. The secondary RES connection is started only when it was
        ' created above.
        Await ResApplicationConnection.StartupAsync
        If SecondaryResApplicationConnection IsNot Nothing Then
            Await SecondaryResApplicationConnection.StartupAsync
        End If
        Await ManagementServiceApplication.StartupAsync
    End Function

    ''' <summary>
    ''' This is bound by the window's tiles. The property is declared before its backing field, but
    ''' works the same as MonitorSettings.
    ''' </summary>
    Public Property PlayoutApplicationConnection As PlayoutApplicationConnection
        Set(value As PlayoutApplicationConnection)
            If _PlayoutApplicationConnection Is Nothing OrElse Not _PlayoutApplicationConnection.Equals(value) Then
                _PlayoutApplicationConnection = value
                NotifyPropertyChanged("PlayoutApplicationConnection")
            End If
        End Set
        Get
            Return _PlayoutApplicationConnection
        End Get
    End Property
    Private _PlayoutApplicationConnection As PlayoutApplicationConnection

    Public Property ResApplicationConnection As ResApplicationConnection
        Set(value As ResApplicationConnection)
            If _ResApplicationConnection Is Nothing OrElse Not _ResApplicationConnection.Equals(value) Then
                _ResApplicationConnection = value
                NotifyPropertyChanged("ResApplicationConnection")
            End If
        End Set
        Get
            Return _ResApplicationConnection
        End Get
    End Property
    Private _ResApplicationConnection As ResApplicationConnection

    Public Property SecondaryResApplicationConnection As ResApplicationConnection
        Set(value As ResApplicationConnection)
            If _SecondaryResApplicationConnection Is Nothing OrElse Not _SecondaryResApplicationConnection.Equals(value) Then
                _SecondaryResApplicationConnection = value
                NotifyPropertyChanged("SecondaryResApplicationConnection")
            End If
        End Set
        Get
            Return _SecondaryResApplicationConnection
        End Get
    End Property
    Private _SecondaryResApplicationConnection As ResApplicationConnection

    Public Property ManagementServiceApplication As PlayoutServiceApplicationConnection
        Set(value As PlayoutServiceApplicationConnection)
            If _ManagementServiceApplication Is Nothing OrElse Not _ManagementServiceApplication.Equals(value) Then
                _ManagementServiceApplication = value
                NotifyPropertyChanged("ManagementServiceApplication")
            End If
        End Set
        Get
            Return _ManagementServiceApplication
        End Get
    End Property
    Private _ManagementServiceApplication As PlayoutServiceApplicationConnection

    ''' <summary>
    ''' This holds the instance handed to AudioMonitorView. It is Nothing when the audio monitor is
    ''' disabled or its source type was not matched.
    ''' </summary>
    Public Property AudioMonitor As AudioMonitorCore6.AudioMonitorBase
        Set(value As AudioMonitorCore6.AudioMonitorBase)
            If _AudioMonitor Is Nothing OrElse Not _AudioMonitor.Equals(value) Then
                _AudioMonitor = value
                NotifyPropertyChanged("AudioMonitor")
            End If
        End Set
        Get
            Return _AudioMonitor
        End Get
    End Property
    Private _AudioMonitor As AudioMonitorCore6.AudioMonitorBase

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub ApplicationConnection_MouseDown(sender As FrameworkElement, e As Input.MouseButtonEventArgs)
        ' Each tile's data context is its connection, whose own ApplicationClicked answers the
        ' click (the remote program for playout, the site for RES). Any other context does nothing.
        Dim Connection = TryCast(sender?.DataContext, ApplicationConnectionBase)
        Connection?.ApplicationClickedCommand.Execute()
    End Sub

    ''' <summary>
    ''' CanDisplaySettings always returns True, so the settings command is never disabled.
    ''' </summary>
    Public ReadOnly Property DisplaySettingsCommand As Prism.Commands.DelegateCommand = New Prism.Commands.DelegateCommand(AddressOf DisplaySettings, AddressOf CanDisplaySettings)
    Private Function CanDisplaySettings() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A fresh Settings object is loaded from the profile instead of editing the live one.
    ''' Cancelling the dialog therefore discards every change and leaves the running display
    ''' untouched.
    ''' </summary>
    Private Async Sub DisplaySettings()
        Dim MonitorSettings As New Monitor.Settings
        MonitorSettings.LoadProfile(My.Application.ProfileName, False)

        Dim ApplicationSettingsWindow As New MonitorSettingsWindow(MonitorSettings) With {.Owner = Me}
        ' ShowDialog returns a nullable Boolean. In the If below, VB treats Nothing as False, so a
        ' dialog closed without a result counts as a cancel.
        Dim Result = ApplicationSettingsWindow.ShowDialog

        If Result Then

            ' The old connections are unloaded before the new settings are published.
            ' LoadDisplayAsync reads My.Application.MonitorSettings, so the assignment below is
            ' what the restart picks up.
            UnloadApplicationConnections()
            My.Application.MonitorSettings = MonitorSettings
            Me.MonitorSettings = MonitorSettings

            'Restart
            Await Task.Run(Function() LoadDisplayAsync())
        End If

    End Sub

    ''' <summary>
    ''' The culture is set on the UI thread before the display loads, so the bound tiles pick it up.
    ''' The load itself runs through Task.Run to keep the window responsive while connections start.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        HelperWpf.SetFrameworkElementCulture(Me)
        Await Task.Run(Function() LoadDisplayAsync())
    End Sub

    ''' <summary>
    ''' The connections are shut down before the application ends with exit code 0. Closing this
    ''' window therefore ends the whole program, not just the window.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        UnloadApplicationConnections()

        My.Application.Shutdown(0)
    End Sub
End Class
