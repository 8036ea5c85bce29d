' Abstract base that monitors a remote playout application over its HTTP API and presents the
' results as bindable properties. StartupAsync marks the object running, takes the shared
' HttpClient, does one read and then starts a one-shot timer. Each tick awaits another read and
' restarts the timer only while still running, so reads never overlap and Shutdown ends the cycle.
' A read resolves the API base URL, looking up the endpoint for cloud-hosted URLs, then fetches
' the version and the status and hands the status text to the derived class's
' DoProcessAppStatusStringWorkAsync. Failures become a Failed status plus a Summary text instead
' of being thrown.
Imports System.ComponentModel
Imports System.Net.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutMonitor6.My.Resources
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Timers
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Prism.Commands

Namespace Connections

    Public MustInherit Class ApplicationConnectionBase

        Implements INotifyPropertyChanged

#Region "Properties"

        ''' <summary>
        ''' One-shot timer (AutoReset False) that fires once per Start; the Elapsed handler restarts
        ''' it after each read. StartupAsync replaces the initial 1000 ms before the first Start.
        ''' </summary>
        Private WithEvents _CheckTimer As New Timers.Timer(1000) With {.AutoReset = False}

        Protected ReadOnly _Settings As ApplicationConnectionSettings
        ''' <summary>
        ''' Cleared by Shutdown and checked before and after each read, so a shutdown during a read
        ''' keeps the timer from restarting.
        ''' </summary>
        Private _IsRunning As Boolean

        Protected _HttpClient As HttpClient

        Public ReadOnly Property Settings As ApplicationConnectionSettings
            Get
                Return _Settings
            End Get
        End Property

#End Region

#Region "Properties for .VIEW"

#Region "Status Properties for .VIEW"

        Private _ApplicationCaption As String
        Public Property ApplicationCaption As String
            Get
                Return _ApplicationCaption
            End Get
            Set(value As String)
                ' Notification is raised only when the value differs. While the field is still
                ' Nothing, every assignment notifies, including assigning Nothing again. The other
                ' reference-typed properties below follow the same pattern.
                If _ApplicationCaption Is Nothing OrElse Not _ApplicationCaption.Equals(value) Then
                    _ApplicationCaption = value
                    NotifyPropertyChanged(NameOf(ApplicationCaption))
                End If
            End Set
        End Property

        Private _ConnectionStatus As ConnectionStatusEnum
        Public Property ConnectionStatus As ConnectionStatusEnum
            Get
                Return _ConnectionStatus
            End Get
            Set(value As ConnectionStatusEnum)
                ' Enum values compare by value, so assigning the current status again raises no
                ' event.
                If Not _ConnectionStatus.Equals(value) Then
                    _ConnectionStatus = value
                    NotifyPropertyChanged(NameOf(ConnectionStatus))
                End If
            End Set
        End Property

        Private _ApplicationVersion As Version
        Public Property ApplicationVersion As Version
            Get
                Return _ApplicationVersion
            End Get
            Set(value As Version)
                If _ApplicationVersion Is Nothing OrElse Not _ApplicationVersion.Equals(value) Then
                    _ApplicationVersion = value
                    NotifyPropertyChanged(NameOf(ApplicationVersion))
                End If
            End Set
        End Property

        Private _ApplicationStatus As ApplicationStatusBase
        Public Property ApplicationStatus As ApplicationStatusBase
            Get
                Return _ApplicationStatus
            End Get
            Set(value As ApplicationStatusBase)
                If _ApplicationStatus Is Nothing OrElse Not _ApplicationStatus.Equals(value) Then
                    _ApplicationStatus = value
                    NotifyPropertyChanged(NameOf(ApplicationStatus))
                End If
            End Set
        End Property

#End Region

#Region "Connection Properties for .VIEW"

        Private _StationName As String
        Public Property StationName As String
            Get
                Return _StationName
            End Get
            Set(value As String)
                If _StationName Is Nothing OrElse Not _StationName.Equals(value) Then
                    _StationName = value
                    NotifyPropertyChanged(NameOf(StationName))
                End If
            End Set
        End Property

        Private _QaeMode As DbCoreShared.QaeModeEnum
        Public Property QaeMode As DbCoreShared.QaeModeEnum
            Get
                Return _QaeMode
            End Get
            Set(value As DbCoreShared.QaeModeEnum)
                If Not _QaeMode.Equals(value) Then
                    _QaeMode = value
                    NotifyPropertyChanged(NameOf(QaeMode))
                End If
            End Set
        End Property

#End Region

#Region "Playout Properties for .VIEW"

        Private _Summary As String
        Public Property Summary As String
            Get
                Return _Summary
            End Get
            Set(value As String)
                If _Summary Is Nothing OrElse Not _Summary.Equals(value) Then
                    _Summary = value
                    NotifyPropertyChanged(NameOf(Summary))
                End If
            End Set
        End Property

        Private _NowPlayingImageLocation As String
        Public Property NowPlayingImageLocation As String
            Get
                Return _NowPlayingImageLocation
            End Get
            Set(value As String)
                If _NowPlayingImageLocation Is Nothing OrElse _
                    Not _NowPlayingImageLocation.Equals(value) Then
                    _NowPlayingImageLocation = value
                    NotifyPropertyChanged(NameOf(NowPlayingImageLocation))
                End If
            End Set
        End Property

#End Region

#End Region

#Region "Construct/Destruct"

        Public Sub New(settings As ApplicationConnectionSettings)
            MyBase.New()
            _Settings = settings
        End Sub

#End Region

#Region "Lifetime Control"

        Public Sub Shutdown()
            _IsRunning = False
            _CheckTimer?.Stop()
            ' Stopping the timer cancels a pending tick; a tick already reading finds _IsRunning
            ' False afterwards and does not restart.
            ConnectionStatus = ConnectionStatusEnum.Off
        End Sub

#End Region

#Region "Background Checking"

        ''' <summary>
        ''' Runs on a thread-pool thread, so the property changes raised by the read come from that
        ''' thread. After the read the interval is reset to 5 seconds whatever StartupAsync chose,
        ''' so a 30-second interval applies only to the first wait.
        ''' </summary>
        Private Async Sub _CheckTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _CheckTimer.Elapsed
            If _IsRunning Then
                Await ReadFromApplicationAsync()
                If _IsRunning Then
                    _CheckTimer.Interval = TimeSpan.FromSeconds(5).TotalMilliseconds
                    _CheckTimer.Start()
                End If
            End If
        End Sub

        Public Async Function StartupAsync() As Task
            _IsRunning = True

            ' Create HttpClient for web calls.
            Dim baseUrl = _Settings.GetApplicationBaseApiUrl()
            _HttpClient = HttpController.Instance

            If baseUrl.IndexOf("cloudplayout.example", StringComparison.InvariantCulture) > 0 Then
                _CheckTimer.Interval = TimeSpan.FromSeconds(30).TotalMilliseconds
            Else
                _CheckTimer.Interval = TimeSpan.FromSeconds(5).TotalMilliseconds
            End If

            ' The first read is awaited before the timer starts, so the first tick comes one
            ' interval after it finishes. ReadFromApplicationAsync catches its own exceptions, so
            ' Start is always reached.
            Await ReadFromApplicationAsync()
            _CheckTimer.Start()
        End Function

        Private Async Function ReadFromApplicationAsync() As Task
            Try
                Dim appApiFullUrl As String = _Settings.GetApplicationBaseApiUrl()

                ' Find Connection string if on Myriad Anywhere Cloud.
                If appApiFullUrl.IndexOf("cloudplayout.example", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    Using browser As New Net.WebClient()
                        Try
                            Dim uri As New Uri(appApiFullUrl)

                            ' This is a synchronous download. Any failure here, such as a bad URI
                            ' or a network error, is swallowed by the outer Catch, and the read
                            ' continues with the unchanged settings URL.
                            Dim endPointJson As String = browser.DownloadString(
                                New Uri($"https://{uri.Host}/json/find_endpoints?username=test"))

                            If Not String.IsNullOrWhiteSpace(endPointJson) Then
                                Try
                                    Dim connString = JsonConvert.DeserializeObject(endPointJson)(0)("ConnectionString")

                                    appApiFullUrl = $"https://{uri.Host}/{connString}/_WebServiceProxy/0/" &
                                        Settings.GetApplicationApiUrlSuffix()

                                Catch ex As Exception
                                    ___BRDebug.ReportError(DatabaseResources.ReadingConnectionInfoFromMyriadAnywhereCloudErrorText, ex, True)
                                End Try
                            End If
                        Catch ex As Exception
                            ' Do nothing.
                        End Try
                    End Using
                End If

                ' Path.Combine appends the segment directly when the base ends in '/'.
                Dim versionUrl As String = IO.Path.Combine(appApiFullUrl, "Application/GetVersion")

                Dim versionRequest = GetHttpRequest(HttpMethod.Get, versionUrl)

                Dim versionResponseMessage = Await _HttpClient.SendAsync(versionRequest)

                ' A failed version call ends the read here with the HTTP status code in the
                ' summary, and the status call is skipped.
                If Not versionResponseMessage.IsSuccessStatusCode Then
                    ConnectionStatus = ConnectionStatusEnum.Failed
                    Summary = String.Format(GeneralResources.CannotConnectTo0Code1Text,
                                            _Settings.NetworkName, versionResponseMessage.StatusCode)
                    Return
                End If

                Dim versionResponseContent As String = Await versionResponseMessage.Content.ReadAsStringAsync()

                If versionResponseContent > "" Then

                    Dim versionJObject As JObject = JObject.Parse(versionResponseContent)

                    If versionJObject IsNot Nothing Then
                        ' Expects a Result object with a FileVersion field. A missing field or
                        ' unparsable version throws into the general Catch, which puts the full
                        ' exception text in Summary.
                        ApplicationVersion = Version.Parse(versionJObject("Result")("FileVersion").ToString())
                    End If
                End If

                Dim statusUrl As String = IO.Path.Combine(appApiFullUrl, "Application/GetStatus")

                Dim statusRequest = GetHttpRequest(HttpMethod.Get, statusUrl)
                Dim statusResponseMessage = Await _HttpClient.SendAsync(statusRequest)
                ' Unlike the version call, a non-success code here throws HttpRequestException,
                ' which produces the cannot-connect summary with the exception message.
                statusResponseMessage.EnsureSuccessStatusCode()

                Dim appStatusString As String = Await statusResponseMessage.Content.ReadAsStringAsync()

                If appStatusString > "" Then
                    ' Passes the resolved URL, so derived classes build further calls against the
                    ' cloud endpoint when one was found. This method only ever assigns Failed;
                    ' reporting a working connection is left to the override.
                    Await DoProcessAppStatusStringWorkAsync(
                        appApiFullUrl, appStatusString)
                Else
                    ConnectionStatus = ConnectionStatusEnum.Failed
                    Summary = DatabaseResources.StatusNotFoundText
                End If

            Catch ex As HttpRequestException
                ConnectionStatus = ConnectionStatusEnum.Failed
                Summary = String.Format(DatabaseResources.CannotConnectToValueErrorText,
                                        _Settings.NetworkName, ex.Message)
            Catch ex As Exception
                ConnectionStatus = ConnectionStatusEnum.Failed
                Summary = ex.ToString()
            End Try
        End Function

        ''' <summary>
        ''' Receives the base URL in use and the raw status body, which is non-empty whenever it is
        ''' called.
        ''' </summary>
        Protected MustOverride Function DoProcessAppStatusStringWorkAsync(
            baseUrl As String, appStatusString As String) As Task

#End Region

#Region "Utility"

        Protected Function GetHttpRequest(method As HttpMethod, url As String) As HttpRequestMessage
            Dim request As New HttpRequestMessage(method, url)
            AddRequestHeaders(request)
            Return request
        End Function

        Protected Sub AddRequestHeaders(request As HttpRequestMessage)
            ' The header is added only when settings exist and the key is non-empty; otherwise
            ' requests are sent without it.
            If _Settings?.XApiKey > "" Then
                request.Headers.Add("X-API-Key", _Settings.XApiKey)
            End If
        End Sub

#End Region

#Region "Commands"

        ''' <summary>
        ''' Prism command for the view to bind. It calls the overridable ApplicationClicked, which
        ''' does nothing unless a derived class overrides it.
        ''' </summary>
        Private ReadOnly _ApplicationClickedCommand As New DelegateCommand(AddressOf ApplicationClicked)
        Public ReadOnly Property ApplicationClickedCommand As DelegateCommand
            Get
                Return _ApplicationClickedCommand
            End Get
        End Property

        Protected Overridable Sub ApplicationClicked()
            ' Optionally implement.
        End Sub

#End Region

#Region "Property Changers"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The event is raised on whichever thread changes the property, including the timer thread
        ''' during reads.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#End Region

    End Class

End Namespace
