Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Configuration
Imports System.Net
Imports System.Net.Security
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.General
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.NotificationClasses
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.MessageBusClasses
Imports GaldeLio.MyriadCore6.Models
Imports GaldeLio.MyriadCore6.Models.Exports
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.Extensions
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Core
Imports GaldeLio.MyriadRemote6.Core
Imports EnabledRESFeaturesInfo = GaldeLio.MyriadRemote6.Core.IConnectionSr.EnabledRESFeaturesInfo
Imports Microsoft.Owin.Hosting
Imports Newtonsoft.Json
Imports Swashbuckle.Application
Imports ___BRDebug
Imports ___BRGeneral

Partial Public Class RemoteEditEngine
  Implements INotifyPropertyChanged

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Region " INotifyPropertyChanger / NotifyPropertyChange "
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub
#End Region

#Region " Current "
  Public Shared Property Current As RemoteEditEngine = Nothing
#End Region

#Region " Dispatcher "
  Public Property Dispatcher As System.Windows.Threading.Dispatcher
#End Region

#Region " RESSettings "
  Public Property RESSettings As RESSettings
#End Region

#Region " AnywhereServiceVersion "
  Private _AnywhereServiceVersion As Version
  Public Property AnywhereServiceVersion As Version
    Get
      Return _AnywhereServiceVersion
    End Get
    Set(value As Version)
      ' A Nothing backing value is always replaced and notified. Otherwise, notification happens
      ' only when the new value differs.
      If _AnywhereServiceVersion Is Nothing OrElse Not _AnywhereServiceVersion.Equals(value) Then
        _AnywhereServiceVersion = value
        NotifyPropertyChanged(NameOf(AnywhereServiceVersion))
      End If
    End Set
  End Property
#End Region

#Region " Metrics "
  Private WithEvents _Metrics As New ObjectWatcher(Me, True)

  ''' <summary>
  ''' Booleans and numbers are stored as their string form because the dictionary holds strings.
  ''' The version key appears only when a version is known.
  ''' </summary>
  Private Sub _Metrics_Timer(sender As ObjectWatcher, e As ObjectWatcher.TimerElapsedEventArgs) Handles _Metrics.Timer
    Dim properties As New Dictionary(Of String, String)

    With Me.RESSettings
      If .UseNewsDatabase Then
        If .IsLegacyNewsSEDatabase Then
          properties("NewsDatabase") = "SE"
        Else
          properties("NewsDatabase") = "v6"
        End If
      Else
        properties("NewsDatabase") = "None"
      End If
      With .Security
        properties("Security.AllowSimplePasswords") = .AllowSimplePasswords
        properties("Security.UseScheduledLogPreConnectMinutes") = .UseScheduledLogPreConnectMinutes
        properties("Security.ScheduledLogPreConnectMinutes") = .ScheduledLogPreConnectMinutes
      End With

      properties("VoiceLink.ProcessingIsEnabled") = .VoiceLinkProcessingIsEnabled
      properties("VoiceLink.ProcessingFile") = .VoiceLinkProcessingFile
    End With

    If Me.AnywhereServiceVersion IsNot Nothing Then
      properties("AnywhereServiceVersion") = AnywhereServiceVersion.ToString
    End If

    _Metrics.TrackEvent("App.Settings", properties, Nothing)

  End Sub
#End Region

#Region " TaskManager "
  Private WithEvents _TaskManager As MyriadTaskManager

  ''' <summary>
  ''' Logging is set up before the task manager, which is given the same logger.
  ''' </summary>
  Public Sub New(dispatcher As System.Windows.Threading.Dispatcher, resSettings As RESSettings, silentMode As Boolean)
    SmartInfoEngines.RemoteEditServerMode = True
    Me.Dispatcher = dispatcher
    Me.RESSettings = resSettings

    Me.SharedLogging.SetupLogging(My.Application.LoggingBasePath, "Engine", AppLog.FileFlags.Error, silentMode)
    _TaskManager = New MyriadTaskManager(Me.Dispatcher, Me.SharedLogging)
    Me.ActiveConnections = New Collections.ObjectModel.ObservableCollection(Of RemoteConnection)
    ' With AutoReset off, each timer fires once per Start and has to be started again to repeat.
    ' The intervals are 10 s, 1 s and 10 s.
    _ConnectionExpiryTimer = New Timers.Timer(10000) With {.AutoReset = False}
    _ProcessingTimer = New Timers.Timer(1000) With {.AutoReset = False}
    _HouseKeepingTimer = New Timers.Timer(10000) With {.AutoReset = False}
  End Sub

  Public ReadOnly Property TaskManager As MyriadTaskManager
    Get
      Return _TaskManager
    End Get
  End Property

  Private _Tasks As New ObservableCollection(Of MyriadTaskBase)
  Public ReadOnly Property Tasks As ObservableCollection(Of MyriadTaskBase)
    Get
      Return _Tasks
    End Get
  End Property

  ''' <summary>
  ''' Returns a copy, so callers can enumerate it while the collection changes. If the copy fails,
  ''' the result is Nothing rather than an exception.
  ''' </summary>
  Public Function GetAllTasks() As List(Of MyriadTaskBase)
    Try
      Return _Tasks?.ToList
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public ReadOnly Property TaskCount As Integer
    Get
      Return _Tasks.Count
    End Get
  End Property
#End Region

#Region " WebServices Hosts "

  ''' <summary>
  ''' Starts the WebServices for SignalR v6 
  ''' </summary>
  ''' <remarks>
  ''' Make sure to check for exceptions! If listener fails to open with elevated rights text will be output to the applog describing how to add the firewall rules in manually. 
  ''' This can only happen if the configuration tool wasn't run or it didn't succeed
  ''' </remarks>
  Private _WebServicesHostv6 As IDisposable
  ''' <summary>
  ''' Optional additional service host for TEST/Health Check use (where a certificate isn't available)
  ''' </summary>
  Private _WebServicesHostv6ForTesting As IDisposable
  ''' <summary>
  ''' Override Http port for Debugging
  ''' </summary>
  Friend Shared ForceHttpModePort As Integer = 0
  ''' <summary>
  ''' TCP Port for Web Control Traffic
  ''' Non-Shared should be used!
  ''' </summary>
  ''' <remarks>
  ''' Only one TCP Port is required for both WCF and REST API
  ''' REST JSON Objects will come 'encoded' in the traditional http protocol
  ''' WCF SOAP/XML Objects will come 'encoded' in the REST API 'namespace'
  ''' Additional Services may come encoded in their respective namespaces
  ''' </remarks>
  Friend WebControlPort As Integer
  ''' <summary>
  ''' Opens the web listener and returns True once it is up. Any failure returns False, except
  ''' that a listener failure on the first attempt is retried once when the configuration tool is
  ''' run. Reaching the end of the loop means both attempts failed that way.
  ''' </summary>
  Private Function StartWebServicesHost() As Boolean
    Dim hostName = Dns.GetHostName
    ' A positive ForceHttpModePort replaces the configured port and also forces plain http
    ' below.
    WebControlPort = If(ForceHttpModePort > 0,
      ForceHttpModePort,
      My.Application.RemoteEditServerSettings.WebControlPort
    )
    Dim httpMode As String
    If AzureStorage.IsConnected OrElse ForceHttpModePort > 0 Then
      httpMode = "http"
    Else
      httpMode = "https"
    End If
    Dim serviceURIStr = $"{httpMode}://+:{WebControlPort.ToString}/{SharedFn.RemoteEditServerBasePathv6}"
    Console.WriteLine("Opening web listener on {0}", serviceURIStr) 'Keep this as it is required for the debugger output

    AuthorizeByApiKeyAttribute.DirectoryDatabase = My.Application.DirectoryDatabase
    ' The key lists are shared, so they are cleared first. That way a second start does not keep
    ' keys left over from an earlier one.
    AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Clear()
    AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Clear()
    AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Add(My.Application.RemoteEditServerSettings.OpenApi.ReadKey)
    AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Add(My.Application.RemoteEditServerSettings.OpenApi.WriteKey)
    AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Add(My.Application.RemoteEditServerSettings.OpenApi.WriteKey) 'allow write key to always act as read key too
    ' This needs Current and its InternalMyriadDatabase to be set before the host starts. A
    ' blank station key falls back to the Azure settings key, but only when Azure storage is
    ' connected.
    Dim brApiKey = RemoteEditEngine.Current.InternalMyriadDatabase.GetStationInfo(0)?.BRApiKey
    If String.IsNullOrWhiteSpace(brApiKey) AndAlso AzureStorage.IsConnected Then
      brApiKey = AzureStorage.CurrentSettings.BRApiKey
    End If
    ' In VB, Nothing compares equal to an empty string, so this test skips both Nothing and
    ' empty keys.
    If brApiKey > "" Then
      AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Add(brApiKey)
    End If


    Dim everyoneSecurityGroupName = GetEveryoneSecurityGroupName()

    For i = 1 To 2
      SharedLogging.Add(
        AppLogItemStruct.SourceTypeEnum.Internal, "",
        String.Format(RemoteResources.MyriadAnywhereServiceStartingOnHostPortText, hostName.ToUpper, WebControlPort)
      )
      Try
        _WebServicesHostv6 = WebApp.Start(Of StartupWebApp)(url:=serviceURIStr)
        SharedLogging.Add(
          AppLogItemStruct.SourceTypeEnum.Internal, "",
         String.Format(DatabaseResources.MyriadAnywhereServiceStartedOnHostPortText, hostName.ToUpper, WebControlPort, serviceURIStr)
        )
        'Start TEST host 
        If My.Application.RemoteEditServerSettings.OpenTestWebControlPort Then
          Dim testWebPort As Integer = My.Application.RemoteEditServerSettings.TestWebControlPort
          Dim testUriStr = $"http://+:{testWebPort.ToString}/{SharedFn.RemoteEditServerBasePathv6}"
          _WebServicesHostv6ForTesting = WebApp.Start(Of StartupWebApp)(url:=testUriStr)
          SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Internal, "",
            String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.WARNINGRESTAPITestWebserviceAlsoAvailableOnHostPortText, hostName.ToUpper, testWebPort, testUriStr)
          )
        End If

        ' This is fire-and-forget and is not awaited, so True is returned before the connections
        ' open. Control is opened before Monitor.
        Task.Run(Async Function()
                   Await Current.AzureMessagingProvider.OpenControlConnection(AzureMessagingProvider.QueueTypeEnum.Control)
                   Await Current.AzureMessagingProvider.OpenControlConnection(AzureMessagingProvider.QueueTypeEnum.Monitor)
                 End Function)

        ' This callback applies to every outbound SSL connection in the process and accepts a
        ' certificate only when there are no policy errors.
        ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, errors) errors = SslPolicyErrors.None
        ' Waits 60 seconds before trying the topics, so a topic still being created is not
        ' missed with an exception.
        Task.Run(Async Function()
                   'maybe we are not ready yet: give the Topic some time to create before we catch an exception
                   Await Task.Delay(TimeSpan.FromSeconds(60))
                   Await Current.AzureMessagingProvider.OpenControlTopicIfAvailableAsync(AzureMessagingProvider.QueueTypeEnum.Control)
                   Await Current.AzureMessagingProvider.OpenControlTopicIfAvailableAsync(AzureMessagingProvider.QueueTypeEnum.Monitor)
                 End Function)

        Return True
      Catch ex As Exception When TypeOf ex.InnerException Is System.Net.HttpListenerException
        AppendException(DebugMode, ex)
        ' The first failure logs a hint to run the configuration tool. The second logs the netsh
        ' details, which is why the Everyone group name is looked up before the loop.
        If i = 1 Then
          'expected exception if configuration tool hasn't been run yet,
          SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Internal, "",
            String.Format(RemoteResources.RunningConfigToolToEnableNewMyriadAnywhereConnectionsAtUrlText, serviceURIStr)
          )
        Else
          'expected exception if configuration tool didn't run or failed to apply the settings
          SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Internal, "",
            String.Format(RemoteResources.FailedListeningForMyriadAnywhereConnectionsTryRunningNetshText, serviceURIStr, ex.InnerException.Message, ToInvariantString(WebControlPort), everyoneSecurityGroupName)
          )
        End If
        ' Without the configuration tool, the setup information is shown and no retry is made.
        ' Otherwise the loop tries to open the listener a second time.
        If Not My.Application.RunRESConfigTool Then
          'only display next step info if configuration tool was not run from within VS 
          'in this case we already got the text on the VS output window
          DisplayHttpServiceInformation()
          Return False
        End If
        'continue loop and try opening the listener again.... this time hopefully it will work 
        ' A main host that opened before the test host failed is closed, so that the retry can open it again.
        If i = 1 Then
          _WebServicesHostv6?.Dispose()
          _WebServicesHostv6 = Nothing
        End If
      Catch ex As Exception
        AppendException(DebugMode, ex)
        SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.Internal, "",
          String.Format(RemoteResources.FailedListeningForNewMyriadAnywhereConnectionsAtUrlErrorText, serviceURIStr, ex.Message)
        )
        Return False
      End Try
    Next
    Return False
  End Function
#End Region

#Region " Azure Messaging Provider "
  Friend WithEvents AzureMessagingProvider As AzureMessagingProvider
#End Region

#Region " Http Service Information "
  ''' <summary>
  ''' The netsh text always uses https and the configured port, even when ForceHttpModePort is
  ''' set. Task.Run lets the caller return without waiting for the message box to close.
  ''' </summary>
  Public Sub DisplayHttpServiceInformation()
    Dim everyoneSecurityGroupName = GetEveryoneSecurityGroupName()
    Dim hostName = Dns.GetHostName
    Dim port As Integer = My.Application.RemoteEditServerSettings.WebControlPort
    Dim sb As New StringBuilder(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources.RunAppAsNonAdminComputerMustBeConfiguredToAllowHTTPInfo1Text, My.Application.Info.Title))
    sb.AppendLine()
    sb.AppendLine(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources.RunAppAsNonAdminComputerMustBeConfiguredToAllowHTTPInfo2Text, My.Application.Info.Title))
    sb.AppendLine()
    sb.AppendLine(String.Format("netsh http add urlacl url=https://+:{0}/ user=""{1}""", ToInvariantString(port), everyoneSecurityGroupName))
    sb.AppendLine()
    ' Deleting the rule before adding it keeps repeated runs from creating duplicate firewall
    ' rules.
    sb.AppendLine(String.Format("netsh advfirewall firewall delete rule name=""Myriad Remote Edit v5 Anywhere Data Connection"" dir=in protocol=TCP localport={0}", ToInvariantString(port)))
    sb.AppendLine(String.Format("netsh advfirewall firewall add rule name=""Myriad Remote Edit v5 Anywhere Data Connection"" dir=in action=allow protocol=TCP localport={0}", ToInvariantString(port)))
    Task.Run(Sub() System.Windows.MessageBox.Show(sb.ToString, My.Application.Info.Title))
  End Sub
#End Region

#Region " InternalMyriadDatabase "
  Private WithEvents _InternalMyriadDatabase As MyriadDatabase
  Public Property InternalMyriadDatabase As MyriadDatabase
    Get
      Return _InternalMyriadDatabase
    End Get
    Set(value As MyriadDatabase)
      ' Same change check as the other setters: notification only on a real change, or when
      ' nothing was set before.
      If _InternalMyriadDatabase Is Nothing OrElse Not _InternalMyriadDatabase.Equals(value) Then
        _InternalMyriadDatabase = value
        NotifyPropertyChanged(NameOf(InternalMyriadDatabase))
      End If
    End Set
  End Property

  ''' <summary>
  ''' The current user is filled in only when the item has no contact (reference 0) and a user is
  ''' set for this async flow. The event is then passed on to the directory without being awaited.
  ''' </summary>
  Private Sub _InternalMyriadDatabase_LogActionEvent(sender As MyriadDatabase, logItem As EventItem) Handles _InternalMyriadDatabase.LogActionEvent
    If logItem IsNot Nothing Then
      If logItem.ContactReference = 0 AndAlso Me.CurrentTaskMyriadUser.Value IsNot Nothing Then
        logItem.ContactReference = Me.CurrentTaskMyriadUser.Value.Reference
        logItem.ContactLoginName = Me.CurrentTaskMyriadUser.Value.LoginName
      End If
      My.Application.DirectoryDatabase.AddEventAsync(logItem)
    End If
  End Sub
#End Region

#Region " Parked Tasks "
  ''' <summary>
  ''' Each async flow sees its own value. A value set inside a call flows into its continuations
  ''' but does not leak back to the caller.
  ''' </summary>
  Public ReadOnly CurrentTaskMyriadUser As New AsyncLocal(Of MyriadUser)
#End Region

#Region " EnabledFeatures "
  Private _EnabledFeatures As EnabledRESFeaturesInfo
  Public Property EnabledFeatures As EnabledRESFeaturesInfo
    Get
      ' Created lazily with default features on first read. The setter is private, so outside
      ' code cannot replace it.
      If _EnabledFeatures Is Nothing Then
        ' We will add features as we go along
        _EnabledFeatures = New EnabledRESFeaturesInfo With {
          .LogEditing = True,
          .AiVoiceLinks = True
        }
      End If
      Return _EnabledFeatures
    End Get
    Private Set(value As EnabledRESFeaturesInfo)
      If _EnabledFeatures Is Nothing OrElse Not _EnabledFeatures.Equals(value) Then
        _EnabledFeatures = value
        NotifyPropertyChanged("EnabledFeatures")
      End If
    End Set
  End Property
#End Region

#Region " Active Connections "

  Private _TriggerDelayedAttributeReloadCts As CancellationTokenSource

  Private ReadOnly _ActiveConnectionsLock As Object = New Object

  Private WithEvents _ActiveConnections As ObservableCollection(Of RemoteConnection)

#End Region

#Region " Connection Expiry Timer "
  ''' <summary>
  ''' The timeout is five poke intervals (300 / 60).
  ''' </summary>
  Private Const SIGNALR_CONNECTION_TIMEOUT_SECONDS As Integer = 300
  Private Const SIGNALR_CONNECTION_POKE_INTERVAL_SECONDS As Integer = 60
  Private WithEvents _ConnectionExpiryTimer As Timers.Timer
#End Region

#Region " Processing Timer "
  'Processing Timer used by Engines and the DirectQueries processing
  'it should not get used for things that cannot complete suddenly and not quickly!
  Private WithEvents _ProcessingTimer As Timers.Timer
#End Region

#Region " _tokenSqlNotifier "

#End Region

#Region " Reconnect Keys "
  ''' <summary>
  ''' 48 hours.
  ''' </summary>
  Private Const RECONNECTKEY_VALIDHOURS As Integer = 48
  Private ReadOnly UserReconnectKeysLock As Object = New Object
  Private _UserReconnectKeys As New Dictionary(Of String, UserReconnectKeySet)
  Private _LastReconnectKeyHousekeepingRun As Date
#End Region

#Region " Analytics "
#End Region

#Region " SharedLogging "
  Private WithEvents _SharedLogging As New AppLog
#End Region

#Region " Monitors & Statistics "
  ''' <summary>
  ''' Statistics are gathered once per hour.
  ''' </summary>
  Private ReadOnly STATS_INTERVAL As TimeSpan = TimeSpan.FromHours(1)  'one hour
  Private _TimeSinceLastStatisticsStopwatch As Stopwatch
#End Region

#Region " HouseKeepingTimer "
  Private WithEvents _HouseKeepingTimer As Timers.Timer
  Private _LastCacheCheckedUtc As Date?
  Private _SendStatsInProgress As Boolean = False
  Private WithEvents _UserTokenSqlNotifier As SqlNotification
#End Region

End Class
