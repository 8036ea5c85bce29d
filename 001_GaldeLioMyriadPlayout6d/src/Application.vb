Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Resources
Imports System.Windows.Threading
Imports System.Xml.Serialization

Imports GaldeLio.Common6
Imports GaldeLio.Common6.XmlMethods
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.WPF_UIMethods
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.SmoothStream6

Imports Microsoft.Win32

Partial Public Class Application
    Inherits System.Windows.Application

    Private _contentLoaded As Boolean

    Private WithEvents _LicenseManager As Licensing6.LicenseManager

    ''' <summary>
    ''' Runs when the license manager reports a new license and copies its support-expired warning
    ''' suppression time into PlayoutSettingsCore; the null check skips the copy when the field
    ''' holds no manager.
    ''' </summary>
    Private Sub _LicenseManager_LicenseInstalled(sender As Object, e As LicenseInstalledEventArgs) Handles _LicenseManager.LicenseInstalled
        If _LicenseManager IsNot Nothing Then
            PlayoutSettingsCore.SuppressSupportExpiredWarningUntilUtc = _LicenseManager.SuppressSupportExpiredWarningUntilUtc
        End If
    End Sub

    Public Sub InitializeComponent()
        If Not _contentLoaded Then
            _contentLoaded = True
            Dim resourceLocater As Uri = New Uri("/MyriadPlayout6d;component/application.xaml", UriKind.Relative)
            System.Windows.Application.LoadComponent(Me, resourceLocater)
        End If
    End Sub

    ''' <summary>
    ''' WPF needs the single-threaded apartment on the UI thread; Main loads the XAML resources once
    ''' through InitializeComponent and then Run blocks until the application shuts down.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()
        Dim app As Application = New Application()
        app.InitializeComponent()
        app.Run()
    End Sub

#Region "AllowedFunctions"
    ''' <summary>
    ''' Holds the feature flags and limits for the running license. Only LogEnabled raises
    ''' PropertyChanged, so bindings see changes to it but not to the auto-properties below, whose
    ''' defaults apply until code sets them.
    ''' </summary>
    Public Class AllowedFeaturesClass
        Implements System.ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected Friend lets code in this assembly raise a change notification for any property
        ''' name it passes.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Property LicenseType As LicenseTypeEnum = LicenseTypeEnum.Unknown

        Public Property LicenseFreeMode As Boolean = False

        Public Property Security As Boolean = True
        Private _LogEnabled As Boolean = True
        Property LogEnabled As Boolean
            Get
                Return _LogEnabled
            End Get
            Set(value As Boolean)
                ' Comparing first means setting the same value again raises no PropertyChanged
                ' event.
                If Not _LogEnabled.Equals(value) Then
                    _LogEnabled = value
                    NotifyPropertyChanged("LogEnabled")
                End If
            End Set
        End Property

        Public Property AutoPlayer As Boolean = False

        Public Property OnAirControl As Boolean = True

        Public Property LogPlayout As Boolean = True

        Public Property SegueEditor As Boolean = True

        Public Property LocalMediaCache As Boolean = True

        Public Property SmartInfo As Boolean = True

        Public Property MaximumNumberQae As Integer = 2

        Public Property MaximumNumberSplits As Integer = 2


        ''' <summary>
        ''' Unknown is explicitly 0, the default for an unset value; the later members take 1 to 4
        ''' in order.
        ''' </summary>
        Public Enum LicenseTypeEnum
            Unknown = 0
            Unlicensed
            Lite
            Admin
            Full
        End Enum
    End Class
#End Region
#Region "Shared ApplicationEngineShared"

    ''' <summary>
    ''' Returns 0 when there is no item or when PlayoutCoreShared cues nothing, -1 for episode
    ''' media, and otherwise the Reference of the media engine that took the cue. Engine, database
    ''' and station are filled in only where the caller left them empty.
    ''' </summary>
    Public Async Function QuickCueMediaItemAsync(sender As Object, params As MyriadDatabaseCore6.QuickPlayParams, silentMode As Boolean) As Task(Of Integer)

        If params.Item Is Nothing Then
            Return 0
        End If

        Select Case params.Item.ContentType
            Case MediaContentTypesEnum.EpisodeMedia
                ' The await finishes at once, so episode media returns -1 without any cue being
                ' attempted.
                Await Task.CompletedTask
                Return -1
        End Select


        If params.MediaEngine Is Nothing Then params.MediaEngine = _MediaEngine
        If params.MyriadDatabase Is Nothing Then params.MyriadDatabase = MyriadDatabase

        ' Null Default. 
        If Not params.StationId.HasValue Then
            ' The station comes from the sending tile when it is an IViewTileStation, otherwise
            ' from the first active station; Max clamps negatives, so a StationId of -1 becomes 0.
            If TypeOf (sender) Is IViewTileStation Then
                Dim stationViewTile As IViewTileStation = TryCast(sender, IViewTileStation)
                params.StationId = Max(stationViewTile.StationId, 0)
            Else
                params.StationId = Max(GetFirstActiveStationId(), 0)
            End If
        End If

        Dim mediaEngine = Await PlayoutCoreShared.QuickCueMediaItemAsync(params, silentMode)
        If mediaEngine Is Nothing Then
            Return 0
        Else
            Return mediaEngine.Reference
        End If


    End Function
    ''' <summary>
    ''' Builds a new engine, picks the remote protocol, loads or builds its settings, starts the SMX
    ''' library, optionally starts a gRPC callback server, creates players and recorders, then wires
    ''' events. It returns False at the first failing step, and only after every step succeeds is
    ''' the engine stored in Me.MediaEngine.
    ''' </summary>
    Friend Async Function CreateSharedMediaEngineAsync(profileName As String, appType As MediaEngineSettings.LoadProfileAppTypeEnum, createPlayerType As MediaEngine.PlayerTypeEnum, remoteMediaEngineAddress As String) As Task(Of Boolean)
        Const DebugMode As DebugMode = CType(5, DebugMode)

        ___BRDebug.EnterMethod2(DebugMode, "", "CreateSharedMediaEngineAsync")

        ' In Visual Basic a Nothing string also equals "", so a null profile name is rejected here
        ' as well.
        If profileName = "" Then
            ___BRDebug.ReportError(MyriadMediaEngineCore6.My.Resources.MediaResources.LoadingTheMediaEngineBecauseNoProfileWasSuppliedErrorText, Nothing, SuppressApplicationMessageBoxes)
            ___BRDebug.ExitMethod2(DebugMode, "no profileName", "CreateSharedMediaEngineAsync")
            Return False
        End If

        ' This local shadows the class-level _MediaEngine that QuickCueMediaItemAsync reads, so
        ' the new engine becomes visible only through the assignment at the end.
        Dim _MediaEngine As MediaEngine = New MediaEngine
        _MediaEngine.ResolveMediaLocationAsync = AddressOf Me.ResolveMediaLocationAsync

        ' Both variables refer to one engine object. For the protocol test below, an address such
        ' as "host:9180" selects Http; an empty address, or ":9180" at position 0, gives IndexOf
        ' not greater than 0 and so selects Grpc.
        Dim mediaEngineRemote As MediaEngine = _MediaEngine

        ' Set the RemoteEngineType regardless of remote or local. We don't want THIS to be changing its mind.
        If remoteMediaEngineAddress > "" AndAlso (remoteMediaEngineAddress.IndexOf(String.Format(":{0}", 9180.ToInvariantString), StringComparison.InvariantCultureIgnoreCase) > 0) Then
            'Use 9180 Address
            mediaEngineRemote.RemoteEngineType = MediaEngineRemote.EngineTypeEnum.Http
        Else
            'Use 9181 Address
            mediaEngineRemote.RemoteEngineType = MediaEngineRemote.EngineTypeEnum.Grpc
        End If

        ' Azure stations get settings built in code, with four players and manual player
        ' assignment, instead of loading a profile file.
        If _IsAzureStation Then
            ' We will not try an find the media engine. 
            mediaEngineRemote.ProfileName = profileName
            mediaEngineRemote.Settings = New MediaEngineSettings(4, 4)
            With mediaEngineRemote.Settings
                .ProfileName = profileName
                .ApplicationType = appType
                .ManualPlayerAssignment = True

                .NumberPlayers = 4
                For i = 1 To 4
                    With .Players(i)
                    End With
                Next
            End With

        Else
            ' Load the media engine settings
            Dim numberSmxPlayerDevices As Integer = 4, numberSmxRecorderDevices As Integer = 32
            ' The profile is loaded allowing 4 SMX player devices and 32 SMX recorder devices. On
            ' failure the settings filename is written to the console in red and creation stops.
            If Not mediaEngineRemote.LoadProfile(appType, profileName, "", numberSmxPlayerDevices, numberSmxRecorderDevices, SuppressApplicationMessageBoxes) Then
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(MyriadMediaEngineCore6.My.Resources.MediaResources.FailedToLoadMediaengineSettingsFromColon0Text, mediaEngineRemote.Settings.GetSettingsFilename)
                Console.ResetColor()
                ___BRDebug.ExitMethod2(DebugMode, "mediaEngine failed to load Profile", "CreateSharedMediaEngineAsync")
                Return False
            Else
                Console.WriteLine(MyriadMediaEngineCore6.My.Resources.MediaResources.LoadedMediaengineSettingsFromColon0Text, mediaEngineRemote.Settings.GetSettingsFilename)
            End If
        End If


        ' When the caller does not choose a player type, SMX players are used.
        If createPlayerType = MediaEngine.PlayerTypeEnum.NotSet Then
            createPlayerType = MediaEngine.PlayerTypeEnum.Smx
        End If
        mediaEngineRemote.RemoteEngineAddress = remoteMediaEngineAddress

        mediaEngineRemote.ApplicationGuid = _PlayoutSettings.Guid
        mediaEngineRemote.StationId = -1

        Try
            ' The SMX library must be initialised with the settings' debug mode before any players
            ' are created; an exception here ends creation with False.
            SmoothStream6.SmoothStreamMethods.InitialiseSmxLibrary(mediaEngineRemote.Settings.SmoothStream.SSDebugMode)
        Catch ex As Exception
            ___BRDebug.ReportError(MyriadMediaEngineCore6.My.Resources.MediaEngineResources.InitialiseSmxLibraryFailedErrorText, ex, CmdLineSilent)
            ___BRDebug.ExitMethod2(DebugMode, "Failed", "CreateSharedMediaEngineAsync")

            Return False
        End Try

        ' gRPC players call back into this process, so a listener on all interfaces at port 9182,
        ' bound to a callback host for the new engine, is started before the players exist. Each
        ' call replaces the shared server field.
        If createPlayerType = MediaEngine.PlayerTypeEnum.Grpc Then
            ' Need to start a common Listening interface for Players' callbacks
            Try

                Dim getOptions = MediaEngCoreShared.GetGrpcOptions(MediaEngCoreShared.GetGrpcOptionsEnum.None)
                _SharedCallbackHostGrpcServer = New Grpc.Core.Server(getOptions)

                ' This server will be Server only.
                Dim callbackServerInstance = New EngineCallbackHostGrpc(_MediaEngine)
                _SharedCallbackHostGrpcServer.Services.Add(MyriadCoreGrpc6.MediaEngineCallback.BindService(callbackServerInstance))
                _SharedCallbackHostGrpcServer.Ports.Add(New Grpc.Core.ServerPort("0.0.0.0", 9182, Grpc.Core.ServerCredentials.Insecure))
                _SharedCallbackHostGrpcServer.Start()

            Catch ex As Exception
                ___BRDebug.ReportError(MyriadMediaEngineCore6.My.Resources.MediaEngineResources.StartingMediaEngineGRPCListenerFailedErrorText, ex, CmdLineSilent)
                ___BRDebug.ExitMethod2(DebugMode, "Failed", "CreateSharedMediaEngineAsync")

                Return False
            End Try
        End If

        ' If bResult is Nothing, the comparison yields Nothing, which If treats as not True, so a
        ' missing result does not count as a failure; only an explicit False does.
        Dim bResult As BooleanResult = Await mediaEngineRemote.CreatePlayersAsync(createPlayerType, SuppressApplicationMessageBoxes)
        Console.WriteLine("Create Players result: {0}", bResult?.ToString)
        If bResult?.Result = False Then
            ___BRDebug.ExitMethod2(DebugMode, "mediaEngine failed to create it's players", "CreateSharedMediaEngineAsync")
            Return False
        End If

        If mediaEngineRemote.CreateRecorders(SuppressApplicationMessageBoxes) = False Then
            ___BRDebug.ExitMethod2(DebugMode, "mediaEngine failed to create it's recorders", "CreateSharedMediaEngineAsync")
            Return False
        End If

        ' This records the player type actually used, which is Smx when NotSet was passed in.
        EngineType = createPlayerType

        AddHandler mediaEngineRemote.NewPlayLogsAvailableEvent, AddressOf NewPlayLogsAvailableEvent

        ' Wire up the mediaEngineRemote to this Application
        AddHandler mediaEngineRemote.PreviewActionEvent, AddressOf HandleMediaEnginePreviewActionEvent
        AddHandler mediaEngineRemote.ActionEvent, AddressOf HandleMediaEngineActionEvent

        ' Only the alias is cleared; the engine stays reachable through the local and is then
        ' published to Me.MediaEngine.
        mediaEngineRemote = Nothing

        Me.MediaEngine = _MediaEngine
        ___BRDebug.ExitMethod2(DebugMode, "", "CreateSharedMediaEngineAsync")
        Return True

    End Function

#End Region

End Class
