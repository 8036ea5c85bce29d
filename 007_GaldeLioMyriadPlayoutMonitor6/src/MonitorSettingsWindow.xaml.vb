' A dialog that edits a Monitor.Settings instance supplied by the caller. OK validates the playout
' host and the RES read key, then saves the profile, and sets DialogResult only on success. The
' audio monitor button edits its settings through an XML round trip. The Settings property raises
' PropertyChanged so bindings follow a replaced instance.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Clients
Imports GaldeLio.AudioMonitorCore6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI

Public Class MonitorSettingsWindow

    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Used to record user actions in this window, such as opening the audio monitor settings.
    ''' </summary>
    Private ReadOnly _WindowWatcher As New WindowWatcher(Me)

    ''' <summary>
    ''' The background hook is applied only under the dark theme.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        If TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

    Public Sub New(monitorSettings As Monitor.Settings)
        InitializeComponent()
        Settings = monitorSettings
    End Sub

    ''' <summary>
    ''' Each failed check returns without setting DialogResult, so the dialog stays open. The RES
    ''' key is required only when a RES host is entered; for example, host "studio1" with an empty
    ''' key blocks, while an empty host passes. A failed SaveProfile also keeps the dialog open.
    ''' With no Settings the dialog closes as accepted without saving.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        If Settings IsNot Nothing Then
            With Settings
                If String.IsNullOrWhiteSpace(.PlayoutConnectionSettings.NetworkName) Then
                    MessageBox.Show(MyriadDatabaseCore6.My.Resources.DatabaseResources.MustEnterComputerNameIPAddressForMyriadPlayoutText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If
                With .ResConnectionSettings
                    If Not String.IsNullOrWhiteSpace(.NetworkName) AndAlso String.IsNullOrWhiteSpace(.XApiKey) Then
                        MessageBox.Show(MyriadDatabaseCore6.My.Resources.DatabaseResources.MustEnterOpenAPIKeyToReadInfoFromRESText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    End If
                End With
                If Not .SaveProfile() Then
                    Exit Sub
                End If
            End With
        End If
        DialogResult = True
    End Sub

    Private Sub MonitorSettingsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Makes bindings format values with the user's current culture.
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub


    Private WithEvents _Settings As Monitor.Settings

    Public Property Settings As Monitor.Settings
        Get
            Return _Settings
        End Get
        Set(value As Monitor.Settings)
            ' Raises only when the instance changes; while the field is Nothing any assignment
            ' raises, including assigning Nothing.
            If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
                _Settings = value
                NotifyPropertyChanged(NameOf(Settings))
            End If
        End Set
    End Property


    Private Sub EditAudioMonitorSettings_Click(sender As Object, e As RoutedEventArgs) Handles EditAudioMonitorSettings.Click
        _WindowWatcher.TrackEvent("EditAudioMonitorSettings")
        ' The current audio settings are passed as XML; a Nothing result leaves them unchanged.
        ' Accepted changes live only in memory until OK saves the profile.
        Dim settingsData = AudioMonitorMethods.ShowSettings(Me, Settings.AudioMonitorSettings.GetXml(True), True, True)
        If settingsData IsNot Nothing Then
            Settings.AudioMonitorSettings.SetXml(settingsData)
        End If
    End Sub

End Class
