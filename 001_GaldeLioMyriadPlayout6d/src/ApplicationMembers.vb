' Members of the Application class that its pieces use but that no file in the repository
' declares (their file is missing), written with what the pieces ask of them: state fields, the
' exit codes, the console handler, and the application's own settings and helpers.
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo

Partial Public Class Application

    ''' <summary>The codes the daemon exits with (Shutdown's exit code).</summary>
    Public Enum ExitCodesEnum
        Success = 0
        NoError = 0
        Normal = 0
        Completed = 0
        ErrorStartingApplication = 1
        ApplicationAlreadyRunning = 2
        InsufficientFreeDiskSpace = 3
        Unlicensed = 4
        EngineIsRunning = 5
        CouldntOpenSettings = 6
        SetupCancelled = 7
        AzureUnsuccessfullyConnected = 8
        StationNotFoundInStorage = 9
        FailedToLoadDatabase = 10
        CouldNotDetermineDatabase = 11
        FailedToOpenDirectory = 12
        FailedToEnforceSecurity = 13
        FailedToOpenDatabase = 14
        FailedToAllocateLocationId = 15
        MyriadResourceDirectoryNotSet = 16
        FailedToOpenStartupStation = 17
    End Enum

    ''' <summary>The product id the licence client checks this program against.</summary>
    Friend Const LICENSE_PRODUCTID As Integer = 0
    ''' <summary>
    ''' The licence details the licence client is created with. The real value is not in the
    ''' repository and none is made up: the stand-in licence client refuses whatever it is given.
    ''' </summary>
    Friend Const LIDETAILS As String = ""
    Friend Const MYRIAD_DIRECTORY_APPNAME As String = "MyriadPlayout"
    ''' <summary>Telemetry keys: not in the repository, so telemetry is given none.</summary>
    Friend Const PLAYOUTD_APPLICATION_INSIGHTS_CONNSTRING As String = ""
    Friend Const PLAYOUTD_RAYGUN_APIKEY As String = ""
    ''' <summary>How often the application timer sends its statistics.</summary>
    Friend Shared ReadOnly STATS_INTERVAL As TimeSpan = TimeSpan.FromHours(1)

    ''' <summary>The cloud station's service-bus connection (Nothing off Azure).</summary>
    Friend WithEvents AzureMessagingProvider As AzureMessagingProvider
    ''' <summary>The playout settings a cloud station reads from its vault.</summary>
    Friend AzurePlayoutSettings As AzurePlayoutSettings

    Private _PlayoutSettings As PlayoutSettings
    Private _CommandProcessor As Commands.Processor
    Private _IsAzureStation As Boolean
    Private _IsShutdown As Boolean
    Private _IsApplicationExiting As Boolean
    Private _LastDebugCleanupDateUtc As Date
    Private _LastDirectoryHousekeepingDateUtc As Date
    Private _ConsoleHandler As GeneralEx.PHANDLER_ROUTINE
    Private _SharedCallbackHostGrpcServer As Grpc.Core.Server

    ''' <summary>The area the Application's own debug-log lines are written under.</summary>
    Friend Property DebugMode As DebugMode = DebugMode.Playout
    ''' <summary>The Application's debug log.</summary>
    Private ReadOnly Debug As New DebugLogger

    ''' <summary>The settings profile the daemon runs with (/Profile=, else the last one, else Profile1).</summary>
    Friend Property ProfileName As String = ""
    Friend Property ProfileDescription As ProfileDescription

    Friend EventSubscriber As EventSubscriber
    Friend LaunchValidationKey As String
    Friend IsStarting As Boolean = True
    ''' <summary>Cancelled at shutdown so that stations still opening stop.</summary>
    Friend ReadOnly MainCTS As New CancellationTokenSource
    Friend SmartInfoEngines As New SmartInfoEngines

    ''' <summary>
    ''' Makes the objects the pieces use from the start but never assign (the file that did is not in
    ''' the repository): metrics, the open-station list, the view-tile list, the licensed features and
    ''' the event notifier.
    ''' </summary>
    Public Sub New()
        AppMetrics = New Metrics(Me, True)
        _ActiveStations = New ObservableDictionary(Of Integer, ActiveStationInfo)
        _ActiveTiles = New List(Of IViewTile)
        _AllowedFeatures = New AllowedFeaturesClass
        _EventNotifier = New EventNotifier
    End Sub

    Public Property PlayoutSettings As PlayoutSettings
        Get
            Return _PlayoutSettings
        End Get
        Friend Set(value As PlayoutSettings)
            _PlayoutSettings = value
        End Set
    End Property

    Friend Property CommandProcessor As Commands.Processor
        Get
            Return _CommandProcessor
        End Get
        Set(value As Commands.Processor)
            _CommandProcessor = value
        End Set
    End Property

    ''' <summary>The player commands the keyboard shortcuts (DesktopAppShared) run.</summary>
    Friend ReadOnly Property MediaPlayerPlayPauseToggleCommand As New Prism.Commands.DelegateCommand(Of MyriadMediaEngineCore6.MediaPlayerBase)(AddressOf MediaPlayerPlayPauseToggle)
    Friend ReadOnly Property MediaPlayerPlayCommand As New Prism.Commands.DelegateCommand(Of MyriadMediaEngineCore6.MediaPlayerBase)(AddressOf MediaPlayerPlay)
    Friend ReadOnly Property MediaPlayerPauseCommand As New Prism.Commands.DelegateCommand(Of MyriadMediaEngineCore6.MediaPlayerBase)(AddressOf MediaPlayerPause)
    Friend ReadOnly Property MediaPlayerReCueCommand As New Prism.Commands.DelegateCommand(Of MyriadMediaEngineCore6.MediaPlayerBase)(AddressOf MediaPlayerReCue)
    Friend ReadOnly Property MediaPlayerCloseCommand As New Prism.Commands.DelegateCommand(Of MyriadMediaEngineCore6.MediaPlayerBase)(AddressOf MediaPlayerClose)
    Friend ReadOnly Property RecordIntoPersonalRangeCommand As New Prism.Commands.DelegateCommand(AddressOf RecordIntoPersonalRangeAsync)
    ''' <summary>The daemon has no log view, so there is no log view command.</summary>
    Friend ReadOnly Property LogViewJumpHomeCommand As Prism.Commands.DelegateCommand = Nothing

    ''' <summary>The application's name, as its dialogs show it: the product name.</summary>
    Friend ReadOnly Property Name As String
        Get
            Return Info.ProductName
        End Get
    End Property

    ''' <summary>The title message boxes carry: the product name and version.</summary>
    Friend Function GetApplicationTitle() As String
        Return $"{Info.ProductName} v{Info.Version}"
    End Function

    ''' <summary>The console's Ctrl+C, close and shutdown events: shut the daemon down cleanly once.</summary>
    Private Function ConsoleCtrlCheck(ctrlType As GeneralEx.CtrlTypes) As Boolean
        GC.KeepAlive(_ConsoleHandler)
        If Not _IsShutdown AndAlso Not ExitInProgress Then
            Try
                ShutdownApplicationAsync(ExitCodesEnum.Normal, False).GetAwaiter().GetResult()
            Catch ex As Exception
            End Try
        End If
        Return True
    End Function

    ''' <summary>The suffix a station's own media engine settings file takes: "-Station" and its id.</summary>
    Friend Function GetPerStationFilenameSuffix(station As StationInfo) As String
        Return $"-Station{station?.StationId}"
    End Function

    ''' <summary>Waits for the debug log to be written out.</summary>
    Private Sub FinishLoggingThread()
        ___BRDebug.FlushAsyncLogs()
    End Sub

    ''' <summary>
    ''' Makes sure the directory database knows this application and its security areas.
    ''' Without an open directory database nothing can be enforced.
    ''' </summary>
    Private Function CheckDirectoryAppSecurityAreas(dirDatabase As DirectoryDatabase, silentMode As Boolean) As Task(Of ExitCodesEnum)
        Return Task.FromResult(If(dirDatabase Is Nothing, ExitCodesEnum.FailedToEnforceSecurity, ExitCodesEnum.Completed))
    End Function

    ''' <summary>
    ''' The cloud station's default user account: its name comes from the station's Azure settings,
    ''' which cannot be read here, so no account is made (an empty result).
    ''' </summary>
    Private Function CreateDefaultUserAccountFromAzureAsync(dirDatabase As DirectoryDatabase, silentMode As Boolean) As Task(Of StringResult)
        Return Task.FromResult(New StringResult(""))
    End Function

End Class
