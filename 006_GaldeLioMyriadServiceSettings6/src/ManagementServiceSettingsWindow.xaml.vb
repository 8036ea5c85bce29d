' Edits a ManagementServiceSettings object in a WPF dialog: the initial Myriad database, the
' playout station and the OCP stations, plus buttons that run firewall configuration tools.
' Assigning ServiceSettings starts ReadStationsAsync, which opens the database, fills Stations and
' calls UpdateStationNames to bind the OCP combo box and resolve the playout station caption. The
' database and playout pickers are DelegateCommands that read the SQL connection string from the
' SharedSettings given to the constructor. OK validates the settings, writes the selected OCP
' station ids back sorted and sets DialogResult.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Telerik.Windows.Controls
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI.SelectStationWindow
Imports Prism.Commands
Imports DbResources = GaldeLio.MyriadServiceSettings6.My.Resources
Imports LocResources = GaldeLio.MyriadServiceSettings6.My.Resources

''' <summary>
''' Window to allow changing of the management service settings.
''' </summary>
Public Class ManagementServiceSettingsWindow
    Inherits Window
    Implements ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Told of the user's choice through UserClickedOk and UserClickedCancel.
    ''' </summary>
    Private ReadOnly _WindowWatcher As New WindowWatcher(Me)

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' XAML bindings match on the exact name passed, so it must equal the property name, such as
    ''' "ServiceSettings" or "PlayoutStationName".
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

#Region "Construction"

    ''' <summary>
    ''' The shared settings must be stored before ServiceSettings is assigned, because the station
    ''' loading it starts reads the connection string from them.
    ''' </summary>
    Public Sub New(ByVal sharedSettings As SharedSettings)


        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._SharedSettings = sharedSettings
    End Sub

#End Region

    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        ' The window is hooked for background colour handling only when the current Telerik theme
        ' is dark.
        If TelerikMethods.Current.IsDarkTheme Then BackgroundColourManager.HookWindowForBackground(Me)
    End Sub

#Region "Properties"

    Private _SharedSettings As SharedSettings
    Private _ServiceSettings As ManagementServiceSettings

    Public Property ServiceSettings() As ManagementServiceSettings
        Get
            Return Me._ServiceSettings
        End Get
        Set(ByVal value As ManagementServiceSettings)
            ' The first assignment always reloads because the field starts as Nothing; assigning
            ' an object that Equals the current one reloads nothing and raises no notification.
            If Me._ServiceSettings Is Nothing OrElse Not Me._ServiceSettings.Equals(value) Then
                Me._ServiceSettings = value
                ' ReadStationsAsync is an Async Sub and is not awaited, so the notification below
                ' fires before the stations have finished loading.
                Me.ReadStationsAsync()
                Me.NotifyPropertyChanged("ServiceSettings")
            End If
        End Set
    End Property

#End Region

#Region "OK/Cancel Buttons"

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OkButton.Click
        ' Checks run in order: a database is required before the OCP selection is looked at.
        If String.IsNullOrWhiteSpace(Me.ServiceSettings.InitialDatabase) Then
            MessageBox.Show(DbResources.ServiceDaemonResources.SpecifyMyriadDatabaseForManagementServiceText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If
        ' The id list is rebuilt from the combo box's current selection, so ids that are no longer
        ' selected are dropped.
        Me.ServiceSettings.OcpStationIds.Clear()
        ' A selection is required only when the OCP daemon is set to start; otherwise an empty
        ' selection leaves the list empty.
        If _ServiceSettings.StartOcpDaemon AndAlso OcpStationsComboBox.SelectedItems.Count = 0 Then
            MessageBox.Show(DbResources.DatabaseResources.NeedToSpecifyAtLeastOneOCPStationText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If
        For Each sel In OcpStationsComboBox.SelectedItems
            ' The selected items are the SelectedStationInfo objects that UpdateStationNames bound
            ' as ItemsSource.
            Me._ServiceSettings.OcpStationIds.Add(sel.StationInfo.StationId)
        Next
        ' Selecting station 7 and then station 3 stores the ids as 3, 7.
        Me.ServiceSettings.OcpStationIds.Sort()
        Me._WindowWatcher.UserClickedOk()
        ' Setting DialogResult to True closes a window opened with ShowDialog and reports success
        ' to the caller.
        Me.DialogResult = True
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelButton.Click
        ' Only the watcher is told here. Database and playout station choices were already written
        ' straight into ServiceSettings by the commands, so they are not undone.
        Me._WindowWatcher.UserClickedCancel()
    End Sub

#End Region

    ''' <summary>
    ''' Neither command is given a CanExecute, so both stay enabled.
    ''' </summary>
    Private ReadOnly _SelectDatabaseCommand As New DelegateCommand(AddressOf SelectDatabaseAsync)
    Private ReadOnly _SelectPlayoutStationCommand As New DelegateCommand(AddressOf SelectPlayoutStationAsync)
    ''' <summary>
    ''' One collection instance stays bound for the window's lifetime and is cleared and refilled
    ''' rather than replaced.
    ''' </summary>
    Private ReadOnly _Stations As New ObservableCollection(Of SelectedStationInfo)

    Public ReadOnly Property SelectDatabaseCommand As DelegateCommand
        Get
            Return Me._SelectDatabaseCommand
        End Get
    End Property

    Public ReadOnly Property SelectPlayoutStationCommand As DelegateCommand
        Get
            Return Me._SelectPlayoutStationCommand
        End Get
    End Property

    Public ReadOnly Property Stations As ObservableCollection(Of SelectedStationInfo)
        Get
            Return Me._Stations
        End Get
    End Property

    ''' <summary>
    ''' Rebinds the combo box, clears its selection and then reselects the stations whose ids are in
    ''' ServiceSettings.OcpStationIds. Any selection the user has not yet confirmed with OK is
    ''' therefore replaced by the stored ids.
    ''' </summary>
    Private Sub UpdateStationNames()
        Me.OcpStationsComboBox.ItemsSource = Me.Stations
        Me.OcpStationsComboBox.SelectedItems.Clear()
        ' Stations is never Nothing because it is a ReadOnly field set at construction, so in
        ' practice this branch means the list is empty.
        If Me.Stations Is Nothing OrElse Me.Stations.Count = 0 Then
            Me.PlayoutStationName = LocResources.GeneralResources.UnknownParenthesesText
        Else
            Dim stationId = Me.ServiceSettings.PlayoutStationId
            Dim stationInfo As SelectedStationInfo = Me.Stations.Where(Function(s) s.StationInfo.StationId = stationId).FirstOrDefault
            If stationInfo Is Nothing Then
                ' If the playout id is 5 and no loaded station has id 5, the name becomes the
                ' not-found text formatted with 5.
                Me.PlayoutStationName = String.Format(DbResources.DatabaseResources.IDNotFoundParenthesesText, stationId)
            Else
                Me.PlayoutStationName = stationInfo.Caption
            End If
            ' A stored id with no matching loaded station is skipped, so it is not selected and is
            ' dropped the next time OK rebuilds the list.
            For Each ocpStationId As Integer In ServiceSettings.OcpStationIds
                Dim sel = Me.Stations.Where(Function(s) s.StationInfo.StationId = ocpStationId).FirstOrDefault()
                If sel IsNot Nothing Then Me.OcpStationsComboBox.SelectedItems.Add(sel)
            Next
        End If
    End Sub

    Private _PlayoutStationName As String

    Public Property PlayoutStationName As String
        Get
            Return Me._PlayoutStationName
        End Get
        Set(ByVal value As String)
            ' The name is updated and a notification raised only when the new value differs from
            ' the current one.
            If Me._PlayoutStationName Is Nothing OrElse Not Me._PlayoutStationName.Equals(value) Then
                Me._PlayoutStationName = value
                Me.NotifyPropertyChanged("PlayoutStationName")
            End If
        End Set
    End Property

    Private Sub RunResConfigToolButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles RunResConfigToolButton.Click
        ' No is the default button, so the tool runs only when the user answers Yes.
        If MessageBox.Show(DbResources.ServiceDaemonResources.CreateFirewallExceptionsForRESDaemonPromptText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then FirewallMethods.RunRESConfigTool()
    End Sub

    Private Sub RunFirewallConfigToolButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles RunFirewallConfigToolButton.Click
        If MessageBox.Show(DbResources.ServiceDaemonResources.CreateFirewallExceptionsForLocalMyriadDaemonsPromptText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
            ' The restart notice is shown only when RunFirewallConfiguration returns True.
            If FirewallMethods.RunFirewallConfiguration() Then MessageBox.Show(DbResources.ServiceDaemonResources.MayNeedRestartManagementServiceForFirewallChangesText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Async Sub SelectDatabaseAsync()
        Dim Params As New SelectDatabaseParams With {.SelectedDatabase = Me.ServiceSettings.InitialDatabase, .AllowEditing = True}
        Dim Selected = SelectDatabaseWindow.Show(Me, Me._SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.MyriadDb, "Select database", Params)
        ' An empty result from the picker means nothing was chosen, and the current database is
        ' kept.
        If Selected = "" Then Exit Sub
        ' The database name is stored before it is opened, so it is kept even if opening fails.
        Me.ServiceSettings.InitialDatabase = Selected
        Using WaitCursor = New WaitCursor()
            Dim Database = New MyriadDatabase(Nothing, Me._SharedSettings.FileLocations, Nothing)
            ' The database is opened and closed again at once under a wait cursor, and the result
            ' of the open is not used afterwards.
            If Await Database.OpenDatabaseAsync(Me.ServiceSettings.InitialDatabase, Me._SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, False)) Then Database.CloseDatabase()
            Database = Nothing
        End Using
        ' The ServiceSettings object itself has not changed, so its setter would not reload the
        ' stations; the reload is started here instead.
        Me.ReadStationsAsync()
    End Sub

    Private Async Sub SelectPlayoutStationAsync()
        Dim NewStationId = Me.ServiceSettings.PlayoutStationId
        ' In a VB string comparison Nothing counts as "", so a connection string or database name
        ' that is Nothing or empty fails this check.
        If Me._SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString > "" And Me.ServiceSettings.InitialDatabase > "" Then
            Using WaitCursor = New WaitCursor()
                Dim Database = New MyriadDatabase(Nothing, Me._SharedSettings.FileLocations, Nothing)
                If Await Database.OpenDatabaseAsync(Me.ServiceSettings.InitialDatabase, Me._SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, False)) Then
                    Dim Selection = New SelectStationParams With {.SelectedStationId = NewStationId}
                    ' The cursor override is turned off while the modal picker is open so the user
                    ' gets a normal pointer, and it is turned back on afterwards.
                    WaitCursor.DisableCursorOverride = True
                    NewStationId = SelectStationWindow.Show(Me, Database, StationInfo.StationTypeEnum.Playout, Selection)
                    ' A negative result leaves PlayoutStationId unchanged.
                    If NewStationId >= 0 Then
                        Me.ServiceSettings.PlayoutStationId = NewStationId
                        Me.UpdateStationNames()
                    End If
                    WaitCursor.DisableCursorOverride = False
                    Database.CloseDatabase()
                End If
            End Using
        Else
            MessageBox.Show(DbResources.DatabaseResources.MustEnterDatabaseConfigurationAndSelectDatabaseToOpenText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    Private Async Sub ReadStationsAsync()
        ' The list is emptied first, so it stays empty while loading and stays empty if the
        ' database fails to open. In that case UpdateStationNames is not called, and the playout
        ' name keeps its previous value.
        Me.Stations.Clear()
        If Me._SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString > "" And Me.ServiceSettings.InitialDatabase > "" Then
            Dim Database = New MyriadDatabase(Nothing, Me._SharedSettings.FileLocations, Nothing)
            If Await Database.OpenDatabaseAsync(Me.ServiceSettings.InitialDatabase, Me._SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(False, False)) Then
                Dim Stations = Await Database.ReadStationInfosAsync()
                If Stations IsNot Nothing Then
                    For Each StationInfo In Stations
                        Dim AddStation = New SelectedStationInfo With {.StationInfo = StationInfo}
                        ' The station's id is copied into its Settings as well as being kept in
                        ' StationInfo.
                        AddStation.Settings.StationId = StationInfo.StationId
                        Me.Stations.Add(AddStation)
                    Next
                End If

                Me.UpdateStationNames()
                Database.CloseDatabase()
            Else
                Database = Nothing
            End If
        Else
            ' With no connection string or no database, the playout name is blanked and the combo
            ' box is left untouched.
            Me.Stations.Clear()
            Me.PlayoutStationName = ""

        End If
    End Sub


End Class
