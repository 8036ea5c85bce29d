' Keeps a SignalR hub connection from this station to an OCP service, pushes station information
' to it and takes log events and output-status callbacks back from it. RequestConnection and the
' Closed handler both lead into CheckConnectionAsync, which builds the HubConnection and its proxy
' once and starts it, with only one caller at a time. When the state reaches Connected, the
' StateChanged handler registers for callbacks, sends controller information and, if the server
' accepts it, sends the full station information. The Send methods each run CheckConnectionAsync
' before invoking a hub method, and they skip the call when no station reference is set.
' IsConnectionRequested is cleared by ReleaseConnectionAsync, which stops further connect
' attempts, and the retry delay grows after each close until a connect resets it.
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Ocp.Station
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.Ocp
Imports Microsoft.AspNet.SignalR.Client

Namespace Connections

    ''' <summary>
    ''' OCP connection that also implements IOcp6Callback, so the hub's "NewLogEvents" and
    ''' "StatusChanged" callbacks, wired in CheckConnectionAsync, arrive at the methods of the same
    ''' names.
    ''' </summary>
    Public Class Ocp6Connection
        Inherits MyriadConnectionBase
        Implements IOcp6Callback

        ''' <summary>
        ''' Fixed at OCP and never reassigned; ConnectionType reports it to the base class.
        ''' </summary>
        Private ReadOnly _ConnectionType As ConnectionTypeEnum = ConnectionTypeEnum.OCP
        Public Overrides ReadOnly Property ConnectionType As ConnectionTypeEnum
            Get
                Return _ConnectionType
            End Get
        End Property

        Private ReadOnly _IsBasicConnection As Boolean = False
        Public Overrides ReadOnly Property IsBasicConnection As Boolean
            Get
                Return _IsBasicConnection
            End Get
        End Property

        ''' <summary>
        ''' A fixed caption that does not depend on which server was reached.
        ''' </summary>
        Public Overrides ReadOnly Property ServerInformation As String
            Get
                Return "BR Encoder"
            End Get
        End Property

        ''' <summary>
        ''' Caches the settings as OcpSettings; if they are of another type this becomes Nothing,
        ''' and CheckConnectionAsync then returns False without connecting.
        ''' </summary>
        Protected Overrides Sub DoSettingsChangedWork()
            _OCPSettings = TryCast(_Settings, OcpSettings)
        End Sub

#Region "Ctor"
        Public Sub New(stationId As Integer)
            MyBase.New(stationId)
        End Sub
#End Region

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below follow whatever object is in the field;
        ''' assigning a new value moves the handlers to it. The field is Nothing until
        ''' CheckConnectionAsync creates a connection and again after Closed.
        ''' </summary>
        Private WithEvents _Connection As HubConnection
        ''' <summary>
        ''' Serialises building the connection in CheckConnectionAsync with stopping it in
        ''' ReleaseConnectionAsync.
        ''' </summary>
        Private ReadOnly _ConnectionLockObject As New Object
        ''' <summary>
        ''' Proxy for the "OcpStationManager" hub; every Invoke below goes through it, and the
        ''' Closed handler sets it to Nothing.
        ''' </summary>
        Friend HubProxy As IHubProxy
        ''' <summary>
        ''' Resets the backoff so that the next close after a successful reconnect starts waiting at
        ''' 1 second again.
        ''' </summary>
        Private Sub _Connection_Reconnected() Handles _Connection.Reconnected
            _RetryDelaySeconds = 0
        End Sub

        Private Sub _Connection_Reconnecting() Handles _Connection.Reconnecting

        End Sub

        Private Sub _Connection_Error(obj As Exception) Handles _Connection.Error
        End Sub

        ''' <summary>
        ''' Seconds to wait after a close before reconnecting. It is incremented before each wait,
        ''' so consecutive closes wait 1, 2, … 10, 10 seconds.
        ''' </summary>
        Private _RetryDelaySeconds As Integer = 0
        Private Const RETRYDELAY_MAX As Integer = 10

        Private _OcpConnectionStatus As ConnectionState
        ''' <summary>
        ''' Mirrors the SignalR connection state; the setter does nothing unless the value actually
        ''' changes.
        ''' </summary>
        Public Property OcpConnectionStatus As ConnectionState
            Get
                Return _OcpConnectionStatus
            End Get
            Private Set(value As ConnectionState)
                If Not _OcpConnectionStatus.Equals(value) Then
                    _OcpConnectionStatus = value
                    ' Connected sets IsConnected True; Disconnected, Connecting and Reconnecting
                    ' set it False; any other state leaves IsConnected as it was.
                    Select Case _OcpConnectionStatus
                        Case ConnectionState.Connected
                            IsConnected = True
                        Case ConnectionState.Disconnected, ConnectionState.Connecting
                            IsConnected = False
                        Case ConnectionState.Reconnecting
                            IsConnected = False
                        Case Else
                    End Select
                    ' The event is raised before the property-changed notification, and both
                    ' happen only on a real change.
                    RaiseEvent OcpConnectionStatusChanged(Me, _OcpConnectionStatus)
                    NotifyPropertyChanged("OcpConnectionStatus")
                End If
            End Set
        End Property
        Public Event OcpConnectionStatusChanged As Action(Of Ocp6Connection, ConnectionState)

        ''' <summary>
        ''' One slot, so only one CheckConnectionAsync at a time can create or start the connection;
        ''' other callers wait up to 5 seconds.
        ''' </summary>
        Private ReadOnly _ConnectingSemaphore As New SemaphoreSlim(1)
        Private _OCPSettings As OcpSettings

        Private _ServiceLocation As String
        ''' <summary>
        ''' Set on every CheckConnectionAsync. Because the field starts as Nothing, the first
        ''' assignment always notifies, and later ones notify only when the text differs.
        ''' </summary>
        Public Property ServiceLocation As String
            Get
                Return _ServiceLocation
            End Get
            Set(value As String)
                If _ServiceLocation Is Nothing OrElse Not _ServiceLocation.Equals(value) Then
                    _ServiceLocation = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns False without marking the connection as requested when there is no address or
        ''' the settings are disabled. Otherwise it resets the backoff, sets IsConnectionRequested
        ''' and starts CheckConnectionAsync. True means the attempt has begun; whether it connects
        ''' shows later through OcpConnectionStatus and IsConnected.
        ''' </summary>
        Public Overrides Function RequestConnection(silentMode As Boolean) As Boolean
            Const DEBUG_INDENT As DebugIndent = DebugIndent.None
            Const DEBUG_MODE As DebugMode = DebugMode.Connection
            BRDebug.EnterMethod(DEBUG_MODE, , , DEBUG_INDENT)

            With Settings
                If .EffectiveComputerAddress = "" Then
                    Return False
                ElseIf Not .EffectiveEnabled Then
                    Return False
                End If
            End With

            ' A fresh request starts the close-retry backoff from zero.
            _RetryDelaySeconds = 0

            ' Must be set before the check starts, because CheckConnectionAsync returns at once
            ' while this is False.
            IsConnectionRequested = True
            Try

                CheckConnectionAsync()
                Return True
            Catch ex As Exception
                BRDebug.ReportError("connecting to Myriad OCP", If(ex.InnerException, ex), True)
                Return False
            Finally
                BRDebug.ExitMethod(DEBUG_MODE, , , DEBUG_INDENT)
            End Try
        End Function

        ''' <summary>
        ''' Hub callback that appends server log events to RecentEvents. A null or empty list is
        ''' ignored. After adding, the oldest items are dropped until fewer than 3000 remain: 2990
        ''' existing plus 20 new gives 3010, so 11 are removed and 2999 are left.
        ''' </summary>
        Public Sub NewLogEvents(stationReference As String, events As List(Of AppLogItemStruct)) Implements IOcp6Callback.NewLogEvents
            If events Is Nothing OrElse events.Count = 0 Then Return
            SyncLock RecentEvents
                ' Changes to the collection go through DispatchService.Invoke, and the lock on the
                ' collection keeps overlapping callbacks from interleaving their add-and-trim.
                DispatchService.Invoke(
                    Sub()
                        RecentEvents.AddRange(events)

                        While RecentEvents.Count >= 3000
                            RecentEvents.RemoveAt(0)
                        End While

                    End Sub
                    )
            End SyncLock
        End Sub

        ''' <summary>
        ''' Hub callback that stores the new output status and derives the issue caption from it.
        ''' Normal states clear the caption, attended-or-unavailable shows it only when
        ''' ShowOCPWarnings is on, and any other value shows its description. The registration reply
        ''' in _Connection_StateChanged uses the same mapping, so a change here should be made there
        ''' too.
        ''' </summary>
        Public Sub StatusChanged(stationReference As String, newStatus As OcpStationOutputsStatusEnum) Implements IOcp6Callback.StatusChanged
            OcpStationStatus = newStatus
            Select Case newStatus
                Case OcpStationOutputsStatusEnum.AllOutputsOn, OcpStationOutputsStatusEnum.Normal, OcpStationOutputsStatusEnum.SomeOutputsOff
                    ConnectionStatusIssueCaption = Nothing
                Case OcpStationOutputsStatusEnum.SomeOutputsAttendedingOrUnavailable
                    ' _OCPSettings is dereferenced without a null check; callbacks are only wired
                    ' after CheckConnectionAsync has found settings.
                    If _OCPSettings.ShowOCPWarnings Then
                        ConnectionStatusIssueCaption = newStatus.EnumDescription
                    Else
                        ConnectionStatusIssueCaption = Nothing
                    End If
                Case Else
                    ConnectionStatusIssueCaption = newStatus.EnumDescription
            End Select
        End Sub

        Private _RecentEvents As ObservableCollection(Of AppLogItemStruct)
        ''' <summary>
        ''' The getter creates the collection on first use, so it never returns Nothing. The setter
        ''' replaces the instance and notifies when it differs from the current one.
        ''' </summary>
        Public Property RecentEvents As ObservableCollection(Of AppLogItemStruct)
            Get
                If _RecentEvents Is Nothing Then _RecentEvents = New ObservableCollection(Of AppLogItemStruct)
                Return _RecentEvents
            End Get
            Set(value As ObservableCollection(Of AppLogItemStruct))
                If _RecentEvents Is Nothing OrElse Not _RecentEvents.Equals(value) Then
                    _RecentEvents = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property

        Private _OcpStationStatus As OcpStationOutputsStatusEnum
        ''' <summary>
        ''' Updated only by the StatusChanged callback; the registration reply in
        ''' _Connection_StateChanged sets the caption but not this property.
        ''' </summary>
        Public Property OcpStationStatus As OcpStationOutputsStatusEnum
            Get
                Return _OcpStationStatus
            End Get
            Private Set(value As OcpStationOutputsStatusEnum)
                If Not _OcpStationStatus.Equals(value) Then
                    _OcpStationStatus = value
                    NotifyPropertyChanged()
                End If
            End Set
        End Property

#Region "Connect & disconnect"

        ''' <summary>
        ''' Clears the proxy and the field first, so the next CheckConnectionAsync builds a fresh
        ''' connection. It then stops and disposes the old one on a background task, ignoring its
        ''' errors, so this handler is not held up. Only the on-air controller then waits out the
        ''' backoff and reconnects.
        ''' </summary>
        Private Async Sub _Connection_Closed() Handles _Connection.Closed
            HubProxy = Nothing
            Dim oldConnection As HubConnection = _Connection
            ' Setting the WithEvents field to Nothing detaches the handlers from the old
            ' connection, so its later events no longer reach this object.
            _Connection = Nothing
            If oldConnection IsNot Nothing Then Task.Run(
                Sub()
                    Try
                        oldConnection.Stop(TimeSpan.FromSeconds(1))
                    Catch
                        ' Don't care
                    Finally
                        Try
                            oldConnection.Dispose()
                        Catch
                            ' Don't care
                        End Try
                        oldConnection = Nothing
                    End Try
                End Sub
            )
            ' When OnAirControl is Nothing the comparison is not True, so no retry happens here,
            ' even though CheckConnectionAsync itself allows connecting without an OnAirControl.
            If OnAirControl?.IsController = True Then
                ' Delay for increasing times up to a maximum interval
                If _RetryDelaySeconds < RETRYDELAY_MAX Then _RetryDelaySeconds += 1
                Await Task.Delay(TimeSpan.FromSeconds(_RetryDelaySeconds))
                ' If ReleaseConnectionAsync has cleared IsConnectionRequested in the meantime,
                ' this check returns False and the connection is not reopened.
                Await CheckConnectionAsync()
            End If
        End Sub

        ''' <summary>
        ''' Gate used by every Send method. It returns True when a connection object already exists
        ''' or a new one has started. It returns False for missing settings, a semaphore timeout, no
        ''' pending request, no address or disabled settings, not being the controller, or a failed
        ''' start. An existing object counts as True whatever its current state.
        ''' </summary>
        Private Async Function CheckConnectionAsync() As Task(Of Boolean)
            Const DEBUG_INDENT As DebugIndent = DebugIndent.None
            Const DEBUG_MODE As DebugMode = DebugMode.Connection
            BRDebug.EnterMethod(DEBUG_MODE, , , DEBUG_INDENT)

            If _OCPSettings Is Nothing Then
                BRDebug.ExitMethod(DEBUG_MODE, "No settings object", , DEBUG_INDENT)
                Return False
            End If

            ' The Try that releases the semaphore starts only after this wait, so a timeout
            ' returns without releasing a slot it never took.
            If Not Await _ConnectingSemaphore.WaitAsync(5000) Then
                BRDebug.ExitMethod(DEBUG_MODE, "Couldn't get semaphore", , DEBUG_INDENT)
                Return False
            End If

            Try
                Try
                    ' Checked after the semaphore is taken, so a release that happened while this
                    ' call was waiting is respected.
                    If Not IsConnectionRequested Then
                        BRDebug.ExitMethod(DEBUG_MODE, "Connection no longer requested", , DEBUG_INDENT)
                        Return False
                    End If

                    With _OCPSettings
                        BRDebug.Append($"Address: '{ .EffectiveComputerAddress}', enabled:{ .EffectiveEnabled}", DEBUG_MODE)

                        If .EffectiveComputerAddress = "" OrElse Not .EffectiveEnabled Then
                            BRDebug.ExitMethod(DEBUG_MODE, "No address/not enabled", , DEBUG_INDENT)
                            Return False
                        End If

                        ' Blocks only when an OnAirControl exists and this station is not the
                        ' controller.
                        If _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsController Then
                            BRDebug.ExitMethod(DEBUG_MODE, "Not On-Air controller", , DEBUG_INDENT)
                            Return False
                        End If

                        ' The service address is built from the computer address with port 9180.
                        ' It is recomputed on each check, but an existing connection keeps its
                        ' original URL until Closed clears it and a new one is built.
                        ServiceLocation = SharedFn.GetOcpServiceAddress(.EffectiveComputerAddress, 9180, False)
                    End With

                    ' When a connection object already exists, SignalR's own reconnecting is
                    ' relied on; a new object is built only after the Closed handler sets the
                    ' field to Nothing.
                    If _Connection Is Nothing Then
                        SyncLock _ConnectionLockObject
                            Dim queryString As New Dictionary(Of String, String)
                            ' These query values are sent with the connection request; AppId is
                            ' the assembly name and may be Nothing when application information is
                            ' unavailable.
                            queryString("AppId") = My.Application?.Info?.AssemblyName
                            queryString("authSecret") = "<auth-secret>"
                            BRDebug.Append($"Creating new HubConnection to '{ServiceLocation}'", DEBUG_MODE)
                            _Connection = New HubConnection(ServiceLocation, queryString)
                            ' The hub name and the callback method names must match the server's.
                            ' The proxy and its handlers are set up before Start, because the
                            ' SignalR client needs proxies created before the connection starts.
                            HubProxy = _Connection.CreateHubProxy("OcpStationManager")
                            HubProxy.On(Of String, List(Of AppLogItemStruct))("NewLogEvents", AddressOf NewLogEvents)
                            HubProxy.On(Of String, OcpStationOutputsStatusEnum)("StatusChanged", AddressOf StatusChanged)
                        End SyncLock
                        Try
                            ' A successful start raises StateChanged with Connected, and that is
                            ' where registration and the first full send happen.
                            Await _Connection.Start()
                        Catch ex As Exception
                            BRDebug.ReportError(description:="starting the connection", ex:=ex, isSevere:=True)
                            BRDebug.ExitMethod(DEBUG_MODE, , , DEBUG_INDENT)
                            Return False
                        End Try
                    Else
                        BRDebug.ExitMethod(DEBUG_MODE, "Already got a Connection object", , DEBUG_INDENT)
                        Return True
                    End If
                Catch ex As Exception
                    BRDebug.ReportError(description:="starting the connection", ex:=ex, isSevere:=True)
                    BRDebug.ExitMethod(DEBUG_MODE, , , DEBUG_INDENT)
                    Return False
                End Try
            Finally
                ' Runs on every path out of the inner Try, including its early Returns, so the
                ' slot is always given back.
                _ConnectingSemaphore.Release()
            End Try

            BRDebug.ExitMethod(DEBUG_MODE, "Finished checking connection", , DEBUG_INDENT)

            Return True

        End Function

        ''' <summary>
        ''' Mirrors each state change into OcpConnectionStatus. On Connected it resets the backoff,
        ''' registers this station for callbacks and sets the caption from the reply, then sends
        ''' controller information. Each hub call has its own Try, so a failed registration does not
        ''' prevent the controller information from being sent.
        ''' </summary>
        Private Async Sub _Connection_StateChanged(newState As StateChange) Handles _Connection.StateChanged
            BRDebug.Append($"OCP6Connection_StateChanged '{newState.NewState}'")
            OcpConnectionStatus = newState.NewState
            Select Case newState.NewState
                Case ConnectionState.Connected
                    _RetryDelaySeconds = 0
                    Try
                        Const DEBUG_MODE As DebugMode = DebugMode.Connection
                        Dim debugMessage As String = $"Registering for OCP callbacks '{_OCPSettings?.StationReference}' as '{CurrentUser?.Name}'"
                        BRDebug.Append(debugMessage, DEBUG_MODE)

                        ' A Nothing reply sets the failed-to-register caption. Registered maps
                        ' CurrentStatus the same way as StatusChanged, StationNotHere sets the
                        ' station-not-available caption, and any other result leaves the caption
                        ' unchanged.
                        Dim res As IOcp6Manager.RegisterForCallbacksResult = Await HubProxy.Invoke(Of IOcp6Manager.RegisterForCallbacksResult)("RegisterForOcpStationCallbacks", _OCPSettings?.StationReference)
                        debugMessage = $"Registering for OCP callbacks '{_OCPSettings?.StationReference}' result [{If(res Is Nothing, "<nothing>", $"{res.Result}, current status:{res.CurrentStatus}")}]"
                        BRDebug.Append(debugMessage, DEBUG_MODE)

                        If res Is Nothing Then
                            ConnectionStatusIssueCaption = MyriadDatabaseCore6.My.Resources.DatabaseResources.FailedToRegisterText
                        Else
                            Select Case res.Result
                                Case IOcp6Manager.RegisterForCallbacksResult.RegisterResultEnum.Registered
                                    Select Case res.CurrentStatus
                                        Case OcpStationOutputsStatusEnum.AllOutputsOn, OcpStationOutputsStatusEnum.Normal, OcpStationOutputsStatusEnum.SomeOutputsOff
                                            ConnectionStatusIssueCaption = Nothing
                                        Case OcpStationOutputsStatusEnum.SomeOutputsAttendedingOrUnavailable
                                            If _OCPSettings.ShowOCPWarnings Then
                                                ConnectionStatusIssueCaption = res.CurrentStatus.EnumDescription
                                            Else
                                                ConnectionStatusIssueCaption = Nothing
                                            End If

                                        Case Else
                                            ConnectionStatusIssueCaption = res.CurrentStatus.EnumDescription
                                    End Select
                                Case IOcp6Manager.RegisterForCallbacksResult.RegisterResultEnum.StationNotHere
                                    ConnectionStatusIssueCaption = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationNotAvailableText
                            End Select
                        End If

                    Catch ex As Exception
                        BRDebug.ReportError($"sending controller location information to Myriad OCP for '{_OCPSettings?.StationReference}'", ex, True)
                    End Try

                    Try
                        ' With ?., a Nothing reply counts as not accepted, so SendAllInfoAsync
                        ' runs only when the server returns a True result.
                        If (Await HubProxy.Invoke(Of BooleanResult)("SetControllerInformation", _OCPSettings?.StationReference, My.Application.LocationInfo))?.Result Then
                            IsConnected = True
                            ' SendAllInfoAsync goes through CheckConnectionAsync again, which
                            ' returns True here because the connection object already exists.
                            Await SendAllInfoAsync()
                        End If
                    Catch ex As Exception
                        BRDebug.ReportError($"sending controller location information to Myriad OCP for '{_OCPSettings?.StationReference}'", ex, True)
                    End Try
                Case Else
                    IsConnected = False
            End Select
            ' IsConnected ends True only for the Connected state, whatever the steps above set it
            ' to.
            IsConnected = newState.NewState = ConnectionState.Connected
        End Sub

        ''' <summary>
        ''' Clears IsConnectionRequested first, so the Closed handler's retry and any waiting
        ''' CheckConnectionAsync give up. It then stops a connection that is not already
        ''' disconnected, allowing 2 seconds. Stopping leads to the Closed handler, which clears and
        ''' disposes the connection.
        ''' </summary>
        Public Overrides Async Function ReleaseConnectionAsync(reason As MyriadDatabaseCore6.OnAirControl.ReleaseReasonEnum) As Task
            Const DEBUG_INDENT As DebugIndent = DebugIndent.None
            Const DEBUG_MODE As DebugMode = DebugMode.Connection
            BRDebug.EnterMethod(DEBUG_MODE, $"Reason: {reason}", , DEBUG_INDENT)
            IsConnectionRequested = False
            Try
                SyncLock _ConnectionLockObject
                    With _Connection
                        ' The null test sits inside the With so that .State is never read on
                        ' Nothing.
                        If _Connection IsNot Nothing Then
                            If .State <> ConnectionState.Disconnected Then
                                .Stop(TimeSpan.FromSeconds(2))
                            End If
                        End If
                    End With
                End SyncLock
                ' Keeps the signature asynchronous; all the work above is synchronous.
                Await Task.CompletedTask
            Catch ex As Exception
            Finally
                BRDebug.ExitMethod(DEBUG_MODE, , , DEBUG_INDENT)
            End Try
        End Function

#End Region

#Region "Send stuff to server"
        ''' <summary>
        ''' Sends the station reference, current user, show information and current OCP log items in
        ''' one "SetAllInformation" call. It stops quietly when there is no station reference, the
        ''' connection check fails, on-air control has information updates turned off, or there is
        ''' no current station information. The result is only logged.
        ''' </summary>
        Public Overrides Async Function SendAllInfoAsync() As Task
            Const DEBUG_INDENT As DebugIndent = DebugIndent.None
            Const DEBUG_MODE As DebugMode = DebugMode.Connection
            BRDebug.EnterMethod(DEBUG_MODE, , , DEBUG_INDENT)
            Dim stationReference As String = _OCPSettings?.StationReference
            If String.IsNullOrWhiteSpace(stationReference) Then
                BRDebug.ExitMethod(DEBUG_MODE, "No stationReference set", , DEBUG_INDENT)
                Return
            End If
            Try
                If Not Await CheckConnectionAsync() Then
                    BRDebug.ExitMethod(DEBUG_MODE, "Not connected", , DEBUG_INDENT)
                    Return
                End If

                If _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsSendingInformationUpdatesEnabled Then
                    BRDebug.ExitMethod(DEBUG_MODE, "EnableSendingInformationUpdates is false", , DEBUG_INDENT)
                    Return
                End If

                ' A Nothing result ends the send, because every payload below comes from this
                ' object.
                Dim stationInfo As StationCurrentInformation = GetStationCurrentInfo(StationId)
                If stationInfo Is Nothing Then
                    BRDebug.ExitMethod(DEBUG_MODE, "Current Info could not be read", , DEBUG_INDENT)
                    Return
                End If

                Try
                    Dim logItems As List(Of LogItem) = stationInfo?.GetCurrentOcpLogItems(True)
                    Dim res As BooleanResult = Await HubProxy.Invoke(Of BooleanResult)("SetAllInformation", stationReference, CurrentUser, stationInfo?.ShowInformation, logItems)
                    If res IsNot Nothing Then
                        BRDebug.ExitMethod(DEBUG_MODE, $"Result:{res}", , DEBUG_INDENT)
                    Else
                        BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                    End If
                Catch ex As Exception
                    BRDebug.ReportError($"Sending current hour information to Myriad OCP for '{stationReference}'", ex, True)
                End Try

            Catch ex As Exception
                BRDebug.ReportError($"checking the connection to Myriad OCP for '{stationReference}'", ex, True)
                BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
            End Try
        End Function


        ''' <summary>
        ''' Runs when the current user changes. It sends "SetCurrentUser" and then, on any non-null
        ''' reply even when Result is False, sends the show information. Unlike the other sends, the
        ''' user is sent even when information updates are disabled, but SendCurrentShowInfoAsync
        ''' then returns False and "Failed" is logged.
        ''' </summary>
        Protected Overrides Async Sub DoCurrentUserChangedWorkAsync()
            Const DEBUG_INDENT As DebugIndent = DebugIndent.None
            Const DEBUG_MODE As DebugMode = DebugMode.Connection

            BRDebug.EnterMethod(DEBUG_MODE, , , DEBUG_INDENT)
            Dim stationReference As String = _OCPSettings?.StationReference
            If String.IsNullOrWhiteSpace(stationReference) Then
                BRDebug.ExitMethod(DEBUG_MODE, "No stationReference set", , DEBUG_INDENT)
                Return
            End If
            Try
                If Not Await CheckConnectionAsync() Then
                    BRDebug.ExitMethod(DEBUG_MODE, "Not connected", , DEBUG_INDENT)
                    Return
                End If

                Try
                    Dim res As BooleanResult = Await HubProxy.Invoke(Of BooleanResult)("SetCurrentUser", stationReference, CurrentUser)
                    If res IsNot Nothing Then
                        If Await SendCurrentShowInfoAsync() Then
                            BRDebug.ExitMethod(DEBUG_MODE, $"Result:{res}", , DEBUG_INDENT)
                        Else
                            BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                        End If
                    Else
                        BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                    End If
                Catch ex As Exception
                    BRDebug.ReportError($"Sending current user information to Myriad OCP for '{stationReference}'", ex, True)
                    BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                End Try
            Catch ex As Exception
                BRDebug.ReportError($"checking the connection to Myriad OCP for '{stationReference}'", ex, True)
                BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
            End Try

        End Sub

        ''' <summary>
        ''' Returns the server's Result for "SetCurrentShowInformation". Every skip, missing reply
        ''' or exception also gives False, so a caller cannot tell a refusal from a failure to send.
        ''' </summary>
        Public Overrides Async Function SendCurrentShowInfoAsync() As Task(Of Boolean)
            Const DEBUG_INDENT As DebugIndent = DebugIndent.None
            Const DEBUG_MODE As DebugMode = DebugMode.Connection
            BRDebug.EnterMethod(DEBUG_MODE, , , DEBUG_INDENT)
            Dim stationReference As String = _OCPSettings?.StationReference
            If String.IsNullOrWhiteSpace(stationReference) Then
                BRDebug.ExitMethod(DEBUG_MODE, "No stationReference set", , DEBUG_INDENT)
                Return False
            End If

            Try
                If Not Await CheckConnectionAsync() Then
                    BRDebug.ExitMethod(DEBUG_MODE, "Not connected", , DEBUG_INDENT)
                    Return False
                End If

                Dim stationInfo As StationCurrentInformation = GetStationCurrentInfo(StationId)
                If stationInfo Is Nothing Then
                    BRDebug.ExitMethod(DEBUG_MODE, "Couldn't find stationInfo", , DEBUG_INDENT)
                    Return False
                End If

                If _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsSendingInformationUpdatesEnabled Then
                    BRDebug.ExitMethod(DEBUG_MODE, "EnableSendingInformationUpdates is false", , DEBUG_INDENT)
                    Return False
                End If

                Try
                    Dim res As BooleanResult = Await HubProxy.Invoke(Of BooleanResult)("SetCurrentShowInformation", stationReference, stationInfo.ShowInformation)
                    If res IsNot Nothing Then
                        BRDebug.ExitMethod(DEBUG_MODE, $"Result:{res}", , DEBUG_INDENT)
                        Return res.Result
                    Else
                        BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                        Return False
                    End If
                Catch ex As Exception
                    BRDebug.ReportError($"Sending current hour information to Myriad OCP for '{stationReference}'", ex, True)
                    BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                    Return False
                End Try
            Catch ex As Exception
                BRDebug.ReportError($"checking the connection to Myriad OCP for '{stationReference}'", ex, True)
                BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sends the current OCP log items through "SetNowPlaying". It uses the same gating as
        ''' SendAllInfoAsync, and the result is only logged.
        ''' </summary>
        Public Overrides Async Function SendCurrentAndNextLogItemsAsync() As Task
            Const DEBUG_INDENT As DebugIndent = DebugIndent.None
            Const DEBUG_MODE As DebugMode = DebugMode.Connection
            BRDebug.EnterMethod(DEBUG_MODE, , , DEBUG_INDENT)
            Dim stationReference As String = _OCPSettings?.StationReference
            If String.IsNullOrWhiteSpace(stationReference) Then
                BRDebug.ExitMethod(DEBUG_MODE, "No stationReference set", , DEBUG_INDENT)
                Return
            End If

            Try
                If Not Await CheckConnectionAsync() Then
                    BRDebug.ExitMethod(DEBUG_MODE, "Not connected", , DEBUG_INDENT)
                    Return
                End If

                Dim stationInfo As StationCurrentInformation = GetStationCurrentInfo(StationId)
                If stationInfo Is Nothing Then
                    BRDebug.ExitMethod(DEBUG_MODE, "Couldn't find stationInfo", , DEBUG_INDENT)
                    Return
                End If

                If _OnAirControl IsNot Nothing AndAlso Not _OnAirControl.IsSendingInformationUpdatesEnabled Then
                    BRDebug.ExitMethod(DEBUG_MODE, "EnableSendingInformationUpdates is false", , DEBUG_INDENT)
                    Return
                End If

                Try
                    Dim logItems As List(Of LogItem) = stationInfo?.GetCurrentOcpLogItems(True)
                    Dim res As BooleanResult = Await HubProxy.Invoke(Of BooleanResult)("SetNowPlaying", stationReference, logItems)
                    If res IsNot Nothing Then
                        BRDebug.ExitMethod(DEBUG_MODE, $"Result:{res}", , DEBUG_INDENT)
                    Else
                        BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                    End If
                Catch ex As Exception
                    BRDebug.ReportError(description:=$"Sending now playing information to Myriad OCP for '{stationReference}'", ex:=ex, isSevere:=True)
                    BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                End Try
            Catch ex As Exception
                BRDebug.ReportError($"checking the connection to Myriad OCP for '{stationReference}'", ex, True)
                BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
            End Try
        End Function

        ''' <summary>
        ''' Forwards a social message through the hub and returns the server's Result, or False on
        ''' any skip or failure. It has no information-updates check, and it records a telemetry
        ''' event before sending.
        ''' </summary>
        Public Overrides Async Function SendSocialMessageAsync(destinations As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean)
            Const DEBUG_INDENT As DebugIndent = DebugIndent.None
            Const DEBUG_MODE As DebugMode = DebugMode.Connection
            BRDebug.EnterMethod(DEBUG_MODE, , , DEBUG_INDENT)
            Dim stationReference As String = _OCPSettings?.StationReference
            If String.IsNullOrWhiteSpace(stationReference) Then
                BRDebug.ExitMethod(DEBUG_MODE, "No stationReference set", , DEBUG_INDENT)
                Return False
            End If

            Try
                If Not Await CheckConnectionAsync() Then
                    BRDebug.ExitMethod(DEBUG_MODE, "Not connected", , DEBUG_INDENT)
                    Return False
                End If

                Dim customData As New Dictionary(Of String, String)
                customData("destinations") = destinations
                customData("source") = source.ToString
                ' True when the message has a "<" followed somewhere later by ">", even across
                ' lines. For example "Now <title>" gives True and "a < b" gives False; CStr turns
                ' the Boolean into "True" or "False".
                customData("containsFileTag") = CStr(Regex.IsMatch(message, "(<).*?(>)", RegexOptions.IgnoreCase Or RegexOptions.Singleline))
                ' Tracked before the hub call, so the event is recorded even when the send then
                ' fails.
                _Watcher.TrackEvent("SendSocialMessage", customData, Nothing)

                Try
                    Dim res As BooleanResult = Await HubProxy.Invoke(Of BooleanResult)("SendSocialMessage", stationReference, destinations, message, source)
                    If res IsNot Nothing Then
                        BRDebug.ExitMethod(DEBUG_MODE, $"Result:{res}", , DEBUG_INDENT)
                        Return res.Result
                    Else
                        BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                        Return False
                    End If
                Catch ex As Exception
                    BRDebug.ReportError($"Sending a Social Message to Myriad OCP '{stationReference}'", ex, True)
                    BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                    Return False
                End Try
            Catch ex As Exception
                BRDebug.ReportError($"checking the connection to Myriad OCP '{stationReference}'", ex, True)
                BRDebug.ExitMethod(DEBUG_MODE, "Failed", , DEBUG_INDENT)
                Return False
            End Try

        End Function

#End Region
    End Class
End Namespace
