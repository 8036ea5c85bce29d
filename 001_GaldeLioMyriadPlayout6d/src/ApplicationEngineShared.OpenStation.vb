Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.AutoPlayer
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Linq
Imports System.Collections.Specialized.BitVector32
Imports System.Runtime.InteropServices
Imports System.Dynamic
Imports System.Drawing.Printing
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Menu.Attributes
Imports ClearScript
Imports GaldeLio.MyriadCore6
Imports Microsoft.AspNet.SignalR.Client
Imports GaldeLio.HardCoreClient6
Imports System.Threading.Tasks
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore6.Grpc

Partial Public Class Application
    Inherits System.Windows.Application

#Region "Constructors and private or shared Methods"

#End Region

    ''' <summary>
    '''     Asynchronously opens the station.
    ''' </summary>
    ''' <param name="newStation">information on the station to be opened</param>
    ''' <param name="newMediaEngine">
    '''     specifies a MediaEngine used to play audio. If a MediaEngine is not
    '''     specified, an AudioEngine is created. All stations in this Player share a MediaEngine
    ''' </param>
    ''' <param name="silentMode">
    '''     if true, no messages are displayed, but result is written either to stdout
    '''     for Windows applications
    ''' </param>
    ''' <returns>boolean indicating success or failure</returns>
    ''' <remarks>Called to open all stations</remarks>
    Friend Async Function OpenStationAsync(newStation As StationInfo,
                                           newMediaEngine As MediaEngine,
                                           silentMode As Boolean) As Task(Of Boolean)
        ' loc is the debug level shared by EnterMethod2 and every ExitMethod2 call, and every
        ' Return below is preceded by an ExitMethod2, so the trace stays balanced on each exit
        ' path.
        Const loc As DebugMode = DebugMode.Function_Progress_Message_Errors
        EnterMethod2(loc, "")
        ' A missing StationInfo fails before the database or any settings are touched.
        If newStation Is Nothing Then
            ExitMethod2(loc, "no Station Info specified")
            Return False
        End If
        ' A station that is already active counts as success (True), so the open can be requested
        ' again without building a second ActiveStationInfo, and no settings are re-read.
        If ActiveStations.ContainsKey(newStation.StationId) Then
            ' already active
            ExitMethod2(loc, "Station already open")
            Return True
        End If

        ' A disabled station fails here; in silent mode nothing reaches the console, and only the
        ' debug trace records the reason.
        If Not newStation.IsEnabled Then
            If Not silentMode Then
                MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationValueIsNotEnabledSoCannotBeOpenedText,
                    newStation.StationName), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
            ExitMethod2(loc, "station is not enabled")
            Return False
        End If

        'subsequent code checks for valid settings and exits if a setting cannot be managed

        If (newStation.StationType <> StationInfo.StationTypeEnum.MyriadPlayout) AndAlso
           (newStation.StationType <> StationInfo.StationTypeEnum.Splitter) Then
            ' Only MyriadPlayout and Splitter stations get past this point, and these are exactly
            ' the two cases handled by the Select Case on StationType further down.
            Dim errorLine As String = String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationTypeFor01NotValidForThisVersionMyriadSoCannotBeOpenedText,
                newStation.StationName, newStation.StationType)
            If Not silentMode Then
                MessageBox.Show(errorLine,
                                GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                Console.WriteLine(errorLine)
            End If
            ExitMethod2(loc, errorLine)
            Return False
        End If

        ' myriadApp is a local alias for My.Application, used for the rest of the method and
        ' cleared just before returning.
        Dim myriadApp As Application = My.Application
        Append(String.Format("opening station: '{0}'", newStation.ToString), DebugMode.Function_Progress_Message_Errors, DebugIndent.None)

        Dim db As MyriadDatabase = myriadApp.MyriadDatabase
        ' The refresh runs before GetStationSettings so that the settings read on the next line
        ' are the refreshed ones for this station id.
        db.RefreshStationSettings(newStation.StationId, CmdLineSilent)
        Dim currentSettings As StationSettings = db.GetStationSettings(newStation.StationId, CmdLineSilent)

        ' When cloud storage is connected, the settings are adjusted to the cloud requirements
        ' before any of the code below reads connections or split settings from them.
        If AzureMethods.AzureStorage.IsConnected Then
            currentSettings.EnforceCloudSettingRequirements(False)
        End If

        'Verify Enabler Codes to determine which Connections should be configured and features available to be enabled
        Dim enablerCodeInfo As StationEnablerCodeInfo = Await db.ReadStationEnablerCodeAsync(newStation.StationId,
                                                                                             True,
                                                                                             False,
                                                                                             silentMode)
        ' A Nothing enabler result is the only enabler failure checked: without it the station
        ' cannot open. In silent mode the text is written in red, and the method returns at once.
        If enablerCodeInfo Is Nothing Then
            Dim errorLine As String =
                    String.Format("'{0}' cannot be opened because it does not have a valid Station Enabler",
                                  newStation.StationName)
            If Not silentMode Then
                MessageBox.Show(errorLine,
                                GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine(errorLine)
            End If
            ExitMethod2(loc, errorLine)
            Return False
        End If

        ' The enabled feature list is printed to the console on every open that passes the enabler
        ' check, whatever silentMode is.
        Console.Write("Enabled Features: ")
        Console.ForegroundColor = ConsoleColor.Green
        Console.WriteLine("{0}", enablerCodeInfo.AvailableFeaturesLine)

        Console.ResetColor()

        ' updateStationInfo gathers whether any StationInfo field changed (name, API key, tagline,
        ' call sign), so WriteStationInfo is called once further down rather than after each
        ' change.
        Dim updateStationInfo As Boolean = False
        ' In VB a string compared with > "" is True only when it is non-empty (Nothing compares as
        ' empty), so a blank enabler name never overwrites the stored one; the InvariantCulture
        ' comparison is case-sensitive, so "Radio One" against a stored "radio one" still replaces
        ' the name.
        If (enablerCodeInfo.StationName > "") AndAlso Not enablerCodeInfo.StationName.Equals(newStation.StationName, StringComparison.InvariantCulture) _
            Then
            newStation.StationName = enablerCodeInfo.StationName
            updateStationInfo = True
        End If

        'AzureRequired
        If _IsAzureStation Then
            ' For cloud stations each of the three values is copied from the AzureStorage current
            ' settings only when the cloud value is non-empty and differs case-sensitively from
            ' the station's own value; a blank cloud value leaves the stored one alone.
            With newStation
                If (AzureMethods.AzureStorage.CurrentSettings.BRApiKey > "") AndAlso
                    (Not AzureMethods.AzureStorage.CurrentSettings.BRApiKey.Equals(.BRApiKey, StringComparison.InvariantCulture)) Then
                    .BRApiKey = AzureMethods.AzureStorage.CurrentSettings.BRApiKey
                    updateStationInfo = True
                End If
                If (AzureMethods.AzureStorage.CurrentSettings.StationTagLine > "") AndAlso
                    (Not AzureMethods.AzureStorage.CurrentSettings.StationTagLine.Equals(.Tagline, StringComparison.InvariantCulture)) Then
                    .Tagline = AzureMethods.AzureStorage.CurrentSettings.StationTagLine
                    updateStationInfo = True
                End If
                If (AzureMethods.AzureStorage.CurrentSettings.StationCallSign > "") AndAlso
                    (Not AzureMethods.AzureStorage.CurrentSettings.StationCallSign.Equals(.CallSign, StringComparison.InvariantCulture)) Then
                    .CallSign = AzureMethods.AzureStorage.CurrentSettings.StationCallSign
                    updateStationInfo = True
                End If
            End With

            ' When no settings were read, the whole connection reconciliation below is skipped,
            ' but station info changes are still written afterwards.
            If currentSettings IsNot Nothing Then
                Dim stationItem As StationSettings = currentSettings
                Dim changesWritten As Boolean = False
                'Configure required OCP Participant for StationEnabler in so 'Ocp' connection is not required '.'.
                If stationItem.Connections IsNot Nothing Then
                    ' The OCP participant connection is recognised only by its ComputerAddress:
                    ' the station set key with "-UTIL" appended. If several connections share that
                    ' address, only the first is considered.
                    Dim stationAddress As String = String.Concat(AzureMethods.AzureStorage.StationSetKey, "-UTIL")
                    Dim connection As SettingsBase =
                            stationItem.Connections.Where(Function(c) (c.ComputerAddress = stationAddress)).FirstOrDefault
                    ' Whether OCPSettings is blank decides the outcome: if it has content, a
                    ' matching connection must exist with the expected StationReference; if it is
                    ' blank, any existing one is removed. changesWritten records whether the
                    ' database needs writing.
                    If Not String.IsNullOrWhiteSpace(AzureMethods.AzureStorage.CurrentSettings.OCPSettings) Then
                        ' The reference is the text "StationId" followed by the number, so
                        ' StationId 12 gives "StationId12".
                        Dim stationRef As String = $"StationId{currentSettings.StationId}"
                        ' A new connection takes a number one higher than the highest existing
                        ' ConnectionNumber: with numbers 1, 2 and 5 it gets 6, and with no
                        ' connections FirstOrDefault yields 0, so it gets 1.
                        If connection Is Nothing Then
                            'create a connection
                            Dim ocpSetting As New Stations.Settings.Connections.OcpSettings With {
                                .StationId = currentSettings.SettingsStationId,
                                .StationReference = stationRef,
                                .ComputerAddress = stationAddress,
                                .ConnectionNumber = (From c In stationItem.Connections
                                                     Order By c.ConnectionNumber Descending).Select(Function(c) c.ConnectionNumber) _
                                                  .FirstOrDefault + 1
                            }
                            stationItem.Connections.Add(ocpSetting)
                            changesWritten = True 'required to write to DB
                        Else
                            'update connection if required
                            Dim ocpSetting As Stations.Settings.Connections.OcpSettings =
                                    TryCast(connection, Stations.Settings.Connections.OcpSettings)
                            ' If the connection found at that address is not an OcpSettings,
                            ' TryCast gives Nothing and it is left untouched. The reference
                            ' compare ignores case, so "stationid12" already counts as matching
                            ' "StationId12" and causes no write.
                            If ocpSetting IsNot Nothing Then
                                If Not String.Equals(ocpSetting.StationReference, stationRef,
                                                     StringComparison.InvariantCultureIgnoreCase) Then
                                    ocpSetting.StationReference = stationRef
                                    changesWritten = True
                                End If
                            End If
                        End If
                    Else
                        ' With no cloud OCP settings the participant connection is dropped from
                        ' the list, and that removal is then written to the database.
                        If connection IsNot Nothing Then
                            stationItem.Connections.Remove(connection)
                            changesWritten = True
                        End If
                    End If
                End If
                ' The database write happens only when the list changed, over a connection opened
                ' just for it and disposed by the Using block.
                If changesWritten Then
                    Try
                        Using cnn = Await db.GetNewDbConnectionAsync(False)
                            Dim result As BooleanResult =
                                    Await DbCoreShared.WriteStationConnectionsAsync(db, cnn, stationItem.SettingsStationId,
                                                                                    stationItem.Connections)
                            ' A failure reported in the BooleanResult is only shown when not
                            ' silent; it does not stop the station from opening.
                            If result?.FailOrExceptionMessage() > "" And Not silentMode Then
                                MessageBox.Show(result.FailAndExceptionMessage,
                                                GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error)
                            End If
                        End Using
                    Catch ex As Exception
                        ' An exception during the write is logged and, when not silent, shown, but
                        ' opening continues with the in-memory connection list as changed above.
                        Append(String.Format("writing station connections failed: {0}", ex.Message),
                               DebugMode.Function_Progress_Message_Errors, DebugIndent.None)
                        If Not silentMode Then
                            MessageBox.Show(ex.Message,
                                            GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End Try
                End If
                'now we are done with it
                stationItem = Nothing
            End If
        End If
        ' This write also covers non-cloud stations whose enabler name differed, because
        ' updateStationInfo is set by the name check as well as by the cloud values.
        If updateStationInfo Then
            db.WriteStationInfo(newStation)
        End If
        'If we get to here then we are going to open it

        'cannot open more than one station at a time so set LastStationId to this value
        myriadApp.PlayoutSettings.LastStationId = newStation.StationId

        ' Without a caller-supplied engine the application's MediaEngine property is used, so
        ' stations opened this way all share that one engine.
        If newMediaEngine Is Nothing Then
            'many stations do not need a mediaengine (tracklimit = 0)
            'so will not get a 'shared' mediaENgine allocated
            newMediaEngine = MediaEngine
        End If
        ' use same audio engine for all stations. AudioEngine controls which audio engine is used (QX or Qae)
        Dim _ActiveStationInfo As New ActiveStationInfo(db, newStation, newMediaEngine, myriadApp.HardwareManager,
                                                        myriadApp.DirectoryDatabase, Me, CmdLineSilent)
        ' The enabler details are kept on the view model only when the new ActiveStationInfo
        ' created one; otherwise they are not stored on it.
        If _ActiveStationInfo.StationInfoViewModel IsNot Nothing Then
            _ActiveStationInfo.StationInfoViewModel.EnablerCodeInfo = enablerCodeInfo
        End If


        'read the item counts as it improves performance
        db.ScheduleStorage.ReadStationsItemCounts(_ActiveStationInfo.StationInfo.FamilyStationId, CmdLineSilent)

        'OnAirControl
        If My.Application.AllowedFeatures.OnAirControl AndAlso _ActiveStationInfo.OnAir IsNot Nothing Then
            ' On-air control is set up only when the feature is allowed and the station has an
            ' OnAir controller. A LocationId of 0 is treated as unset and replaced by the shared
            ' LocationId.
            Dim controller As OnAirControl = _ActiveStationInfo.OnAir
            If controller.LocationId = 0 Then
                controller.LocationId = SharedSettings.LocationId
            End If
            ' When playout settings carry OnAirControl values, their lock level and control mode
            ' replace the controller's own values; the null-conditional chain skips this when any
            ' part is missing.
            If My.Application?.PlayoutSettings?.OnAirControl IsNot Nothing Then
                controller.LockLevel = My.Application.PlayoutSettings.OnAirControl.LockLevel
                controller.ControlMode = My.Application.PlayoutSettings.OnAirControl.ControlMode
            End If
            ' Only two modes do work here: Unmanaged reads the current controller and subscribes
            ' to database notifications, and PersonalControl asks for control as a local request.
            ' DisabledAutomation, Disable and Local have empty cases.
            Select Case controller.ControlMode
                Case OnAirControl.ControlModeEnum.Unmanaged
                    controller.ReadCurrentController(True)
                    controller.RequestDatabaseNotifications()

                Case OnAirControl.ControlModeEnum.DisabledAutomation
                Case OnAirControl.ControlModeEnum.Disable
                    'nothing to do           
                Case OnAirControl.ControlModeEnum.Local
                Case OnAirControl.ControlModeEnum.PersonalControl
                    controller.RequestOnAirControl(OnAirControl.RequestReasonEnum.LocalInitiated, CmdLineSilent)
            End Select
            ' Sending information updates starts enabled; the Onboard line assignments below may
            ' turn it off again.
            controller.IsSendingInformationUpdatesEnabled = True
            'only need to check isale if we are not going to request things from the nowplayingservice
            Dim isaleHardware = From l In CType(My.Application.HardwareManager, HardwareManagerBase).LineAssignments
                                Where (l.Assignment.AssignmentType = HardwareManagerBase.LineAssignmentTypeEnum.
                                       Onboard)
                                Select l

            ' The query takes every Onboard-type line assignment in the application's hardware
            ' manager, not only ones tied to this station, and ToList fixes that set so Any and
            ' the loop below work on the same items.
            Dim lineAssignments As List(Of HardwareManagerBase.LineAssignment) =
                    (From l In isaleHardware Select l).ToList
            If lineAssignments.Any Then
                'there are some Isale assignments on this line
                'we need to respond to ISALE requests for this line/station
                'for all hardware assignments that are of type ISALE, and the hardware is Active
                'register the line for the ISALE request 
                'except when we get sent a Request to start
                For Each line In lineAssignments
                    ' Each assignment can overwrite the flag, so the last one that acts wins.
                    ' ActivateRemote sets it to whether its line is Active, so an inactive line
                    ' turns updates off, while DisableRemote and EnableRemote act only on an
                    ' Active line. For example, an inactive ActivateRemote followed by an active
                    ' EnableRemote ends with True.
                    Dim assignment As OACControl = line.Assignment
                    Select Case assignment.Action
                        Case OACControl.ActionEnum.ActivateRemote
                            'this action activates by ISALE and cannot deactivated, cannot have state of undefined
                            controller.IsSendingInformationUpdatesEnabled = line.State =
                                                                            HardwareLineStateEnum.Active
                        Case OACControl.ActionEnum.DisableRemote
                            If line.State = HardwareLineStateEnum.Active Then
                                controller.IsSendingInformationUpdatesEnabled = False
                            End If
                        Case OACControl.ActionEnum.EnableRemote
                            If line.State = HardwareLineStateEnum.Active Then
                                controller.IsSendingInformationUpdatesEnabled = True
                            End If
                        Case Else
                    End Select
                Next
            End If
            ' Only the local reference is cleared; the controller stays reachable through
            ' _ActiveStationInfo.OnAir.
            controller = Nothing
            ' Training stations skip CheckAddStation and all external connections, so
            ' ExternalConnections keeps whatever the ActiveStationInfo constructor put in it.
            If Not _ActiveStationInfo.StationInfo.IsTrainingStation Then
                ' The station id is passed to CheckAddStation before any connection object is
                ' created for this station.
                MyriadConnectionBase.CheckAddStation(newStation.StationId)
                Dim externalConnections As New List(Of MyriadConnectionBase)
                'create External Connections for all Settings that do not match the Settings Only connection pairs
                ' In this version only one external Connection Types are supported.(Ocp & Settings)

                'add the streamcontroller here if we create them
                'now add the other Connection types that are known
                For Each mySetting In currentSettings.Connections.Where(Function(c) c.ConnectionType =
                                                                                     ConnectionTypeEnum.BREncoder1Service And
                                                                                     c.EffectiveEnabled)
                    ' One BREncoder1ServiceConnection is built for each effectively enabled
                    ' settings entry of that type, with no enabler check, unlike the OCP
                    ' connections below.
                    Dim streamController As New BREncoder1ServiceConnection(newStation.StationId) With {
                    .Settings = mySetting
                        }
                    'OnAir Control Required to select Line when enabling Encoder
                    If _ActiveStationInfo.OnAir IsNot Nothing Then
                        streamController.OnAirControl = _ActiveStationInfo.OnAir
                    End If
                    externalConnections.Add(streamController)
                Next

                'OCP enabled
                If enablerCodeInfo?.Ocp Then
                    For Each mySetting In currentSettings.Connections.Where(Function(c) c.ConnectionType =
                                                                                         ConnectionTypeEnum.OCP And
                                                                                         c.EffectiveEnabled)
                        Dim streamController As New Connections.Ocp6Connection(newStation.StationId) With {
                    .Settings = mySetting
                        }
                        'OnAir Control Required to select Line when enabling Encoder
                        If _ActiveStationInfo.OnAir IsNot Nothing Then
                            streamController.OnAirControl = _ActiveStationInfo.OnAir
                        End If
                        externalConnections.Add(streamController)
                    Next
                End If
                ' Each new connection is announced on the console and then appended to the
                ' station's ExternalConnections, where the audio engine and the split player below
                ' pick them up.
                If externalConnections.Count > 0 Then
                    For Each conn In externalConnections
                        Console.WriteLine(String.Format(Localisation.My.Resources.GeneralResources.CreatingConnectionTo0Text,
                                                        conn?.Settings?.ToString))
                    Next
                    _ActiveStationInfo.ExternalConnections.AddRange(externalConnections)
                End If
                'does Myriad only station require a AudioEngine
                'SignalR will run on all type of station
            End If
        End If
        ' Per-type setup; the two cases match the two station types that passed the earlier type
        ' check.
        Select Case _ActiveStationInfo.StationInfo.StationType
            Case StationInfo.StationTypeEnum.MyriadPlayout
                ' Split managers and the audio engine are set up only when the LogPlayout feature
                ' is allowed.
                If myriadApp.AllowedFeatures.LogPlayout Then
                    'AllowLogPlayout
                    If Not _ActiveStationInfo.StationInfo.IsTrainingStation Then
                        ' If SplitMaster and Split Client
                        Select Case currentSettings.Split.SplitType
                            ' Master, client-late and client-early split types get a manager from
                            ' SplitManagers, looked up by the split's ExternalReference and the
                            ' station id; when Nothing comes back, the station has no split
                            ' manager.
                            Case StationSettings.SplitSettingsClass.SplitTypeEnum.SplitLogMaster,
                                 StationSettings.SplitSettingsClass.SplitTypeEnum.SplitLogClientLate,
                                 StationSettings.SplitSettingsClass.SplitTypeEnum.SplitLogClientEarly
                                'Determine if we need to run multiple Splits ( same IP address set multi = 1)
                                Dim manager As ISplitManager =
                                        SplitManagers.GetOrCreateManager(db, currentSettings.Split.ExternalReference,
                                                                         newStation.StationId)
                                If manager IsNot Nothing Then
                                    _ActiveStationInfo.SplitManager = manager
                                    ' The manager's settings are replaced on every open with this
                                    ' station's Split settings.
                                    _ActiveStationInfo.SplitManager.Settings = currentSettings.Split
                                    'and now we should test to ensure that no split manager is connecting to this 
                                    'Client Master but with a different SharedSetting.ProfileName
                                    'we need to test if this staion is the Splikt master for this client
                                    'in which case break the existing link
                                    If currentSettings.Split.SplitType =
                                       StationSettings.SplitSettingsClass.SplitTypeEnum.SplitLogClientLate Then
                                        ' breakConnection starts True, and only a master address
                                        ' that is local keeps the existing link. When the registry
                                        ' DWord UseProfileAsServiceAddressSuffix is nonzero (0 if
                                        ' absent) and the address has a "/" after its first
                                        ' character, it is split into host and profile. For
                                        ' example, "studiohost/Evening" keeps the link only if
                                        ' studiohost is local and ProfileName matches "Evening"
                                        ' ignoring case. Otherwise the whole address is tested for
                                        ' being local.
                                        Dim breakConnection As Boolean = True
                                        If BRRegistry.
                                               ReadDWord(BRRegistry.HiveConstants.HKLM,
                                                         String.Concat(
                                                             PlayoutSettingsCore.SharedHkcuRegistryKey,
                                                             "\ServiceConnections"),
                                                         "UseProfileAsServiceAddressSuffix", 0) <>
                                           0 AndAlso currentSettings.Split _
                                                                    .MasterComputerAddress _
                                                                    .IndexOf("/",
                                                                             StringComparison.InvariantCultureIgnoreCase) >
                                           0 Then
                                            Dim addresses As String() =
                                                    currentSettings.Split.MasterComputerAddress.Split("/"c)

                                            If IsLocalIpAddress(addresses(0)) AndAlso
                                               String.Equals(addresses(1), My.Application.SharedSettings.ProfileName,
                                                             StringComparison.InvariantCultureIgnoreCase) Then
                                                'to our own profile name so do not break connection
                                                breakConnection = False
                                            End If
                                        Else
                                            If IsLocalIpAddress(currentSettings _
                                                                          .Split.MasterComputerAddress) Then
                                                breakConnection = False
                                            End If
                                        End If
                                        If breakConnection Then
                                            ' Breaking the link removes every remote split master
                                            ' from the manager, then adds a fresh
                                            ' RemoteSplitMaster built from this station's id,
                                            ' attributes id and split settings.
                                            manager.RemoveAllRemoteSplitMasters()
                                            'This call will break any existing connection back to Myriad22
                                            manager _
                                                      .AddSplit(New RemoteSplitMaster(db, newStation.StationId,
                                                                                      db.GetStationAttributesId(newStation.
                                                                  StationId),
                                                                                      currentSettings.Split))
                                        End If
                                    End If
                                End If
                        End Select
                        ' Whenever a split manager was set, it gets the station's OnAir
                        ' controller; this runs even when OnAir is Nothing.
                        If _ActiveStationInfo.SplitManager IsNot Nothing Then
                            _ActiveStationInfo.SplitManager.OnAirControl = _ActiveStationInfo.OnAir
                        End If
                    End If
                    ' A non-training station's audio engine receives the split manager, the
                    ' connection list, the hardware manager and the CommandProcessor; a training
                    ' station's engine gets only the database and media engine.
                    If Not _ActiveStationInfo.StationInfo.IsTrainingStation Then
                        'AllowLogPlayout
                        'create the Myriad22QaeAudioEngine component
                        ' we need the external connections to be created 
                        'list of Connections to create
                        Dim listOfConnections As New List(Of MyriadConnectionBase)
                        ' The engine receives a separate list object holding the same connections,
                        ' not the ExternalConnections list itself.
                        For Each connection In _ActiveStationInfo.ExternalConnections
                            listOfConnections.Add(connection)
                        Next

                        _ActiveStationInfo.Qae =
                            New QnxtAudioEngine(db, newMediaEngine, _ActiveStationInfo.SplitManager, listOfConnections,
                                                _ActiveStationInfo.HardwareManager, CommandProcessor)
                    Else
                        'trainign station
                        _ActiveStationInfo.Qae =
                            New QnxtAudioEngine(db, newMediaEngine, Nothing, Nothing, Nothing, Nothing)
                    End If

                    ' The engine's station, callback and settings are assigned after construction.
                    ' SilentMode is always True for the engine, whatever silentMode was passed in
                    ' here.
                    With _ActiveStationInfo.Qae
                        .StationId = _ActiveStationInfo.StationInfo.StationId
                        .AppCallback = myriadApp
                        .PlayoutSettings = CType(My.Application.PlayoutSettings, PlayoutSettingsCore)
                        .SharedSettings = My.Application.SharedSettings
                        .ForceQaeMode = My.Application.PlayoutSettings.Qae.ForceQaeMode
                        .SilentMode = True
                    End With
                    ' The log takes the engine's QaeState only after the engine has been
                    ' configured above.
                    _ActiveStationInfo.MyriadLog.QaeState = _ActiveStationInfo.Qae.QaeState
                End If
                ' Auto player setup runs in a fixed order: the context first, because the engine
                ' is constructed from it; then the engine's own media engine of type AutoPlayer,
                ' with ResolveMediaLocationAsync resolving media locations; then the settings; and
                ' finally Start.
                If myriadApp.AllowedFeatures.AutoPlayer Then
                    'This is only to start the AutoPlayerEngine, not to read the settings etc
                    'The settings are read when the AutoPlayerWindow is opened
                    'but if the AUtoPlayer is not enabled, the AutoPlayer tab in the 
                    'StationStatusWindow cannot create an AutoPlayerEngine and/or load
                    'so we have to enble the AutoPlayer in the "background"
                    'we do this here and neverreally stop it
                    '   we have created the context that the settings belongs to
                    _ActiveStationInfo.AutoPlayerContext =
                        New MyriadPlayoutCore6.AutoPlayer.AutoPlayerContext With {
                            .MyriadDatabase = db,
                            .StationId = _ActiveStationInfo.StationInfo.StationId,
                            .CmdLineSilent = CmdLineSilent,
                            .DirectoryDatabase = My.Application.DirectoryDatabase,
                            .SharedSettings = My.Application.SharedSettings
                        }

                    _ActiveStationInfo.AutoPlayerContext.AutoPlayerEngine =
                        New MyriadPlayoutCore6.AutoPlayer.AutoPlayerEngine(
                            _ActiveStationInfo.AutoPlayerContext,
                            newMediaEngine.Settings)

                    Await _ActiveStationInfo.AutoPlayerContext.AutoPlayerEngine _
                        .CreateMediaEngineAsync(AddressOf ResolveMediaLocationAsync, MediaEngine.PlayerTypeEnum.AutoPlayer, "")

                    ' The result of ReadAsync does not change anything: the settings object is
                    ' attached to the context and the engine is started whether or not the read
                    ' succeeded.
                    Dim playerSettings As New AutoPlayerSettings(_ActiveStationInfo.AutoPlayerContext)
                    If Await playerSettings.ReadAsync(_ActiveStationInfo.AutoPlayerContext) _
                        Then
                    End If
                    'assign the context (might not be required, but AutoPlayerEngine might not ever read the settings
                    'as it is only running to prepare
                    _ActiveStationInfo.AutoPlayerContext.Settings = playerSettings
                    _ActiveStationInfo.AutoPlayerContext.AutoPlayerEngine.Start()

                End If

            Case StationInfo.StationTypeEnum.Splitter
                ' The split player is built from the station id, its attributes id, the media
                ' engine, the split settings and the enabler's SplitBreaks and SplitGroups, which
                ' are Nothing only if the enabler is; it also gets the station's OnAir controller.
                _ActiveStationInfo.LocalSplitPlayer = New LocalSplitPlayer(db, _ActiveStationInfo.StationInfo.StationId,
                                                                           db.GetStationAttributesId(_ActiveStationInfo.
                            StationInfo.StationId),
                                                                           newMediaEngine, currentSettings.Split,
                                                                           enablerCodeInfo?.SplitBreaks,
                                                                           enablerCodeInfo?.SplitGroups) _
                    With {
                                       .OnAir = _ActiveStationInfo.OnAir
                                   }
                If _ActiveStationInfo.ExternalConnections IsNot Nothing Then
                    ' Only connections implementing IMyriadConnection are handed to the split
                    ' player, plus the split manager if one is already set on the station.
                    _ActiveStationInfo.LocalSplitPlayer.ExternalConnections.AddRange(
                        _ActiveStationInfo.ExternalConnections.
                            Where(Function(c) TypeOf c Is IMyriadConnection))
                    'add the splits Master connection
                    If _ActiveStationInfo.SplitManager IsNot Nothing Then
                        _ActiveStationInfo.LocalSplitPlayer.ExternalConnections.Add(_ActiveStationInfo.SplitManager)
                    End If
                End If
                ' A Nothing startup result ends splitter setup silently; True leads to the split
                ' manager hookup; False reports the failure through ReportError but the open still
                ' goes on.
                Dim playerResult As BooleanResult =
                        Await _ActiveStationInfo.LocalSplitPlayer.StartupAsync(silentMode)
                If playerResult IsNot Nothing Then
                    If playerResult.Result Then
                        'only if we connected to db
                        Dim stationId As Integer = _ActiveStationInfo.StationInfo.StationId
                        ' The manager comes from the same lookup used for log stations, so its
                        ' Settings and OnAirControl are filled only when empty, and values already
                        ' there are kept.
                        Dim manager As ISplitManager =
                                SplitManagers.GetOrCreateManager(db, currentSettings.Split.ExternalReference, stationId)
                        If manager IsNot Nothing Then
                            _ActiveStationInfo.SplitManager = manager
                            If _ActiveStationInfo.SplitManager.Settings Is Nothing Then
                                _ActiveStationInfo.SplitManager.Settings = currentSettings.Split
                            End If
                            If _ActiveStationInfo.SplitManager.OnAirControl Is Nothing Then
                                _ActiveStationInfo.SplitManager.OnAirControl = _ActiveStationInfo.OnAir
                            End If
                            manager.AddSplit(_ActiveStationInfo.LocalSplitPlayer)
                        End If
                    Else
                        ReportError(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StartingSplitPlayerText,
                                    playerResult.FailOrExceptionMessage(),
                                    silentMode)
                    End If
                End If
        End Select
        ' With multi-station enabled each station gets its own WebServiceHost, built with the
        ' smart info engine fetched for its station id (passed as both arguments); otherwise it
        ' shares the application-wide host.
        If CType(My.Application.PlayoutSettings, PlayoutSettingsCore).MultiStationEnabled Then
            _ActiveStationInfo.WebServiceHost =
                New Connections.WebServiceHost(My.Application.PlayoutSettings, _ActiveStationInfo.MyriadDatabase,
                                               _ActiveStationInfo.MediaEngine, _ActiveStationInfo.StationInfo.StationId,
                                               My.Application.SmartInfoEngines _
                                                  .GetEngine(_ActiveStationInfo.StationInfo.StationId,
                                                             _ActiveStationInfo.StationInfo.StationId, CmdLineSilent))
        Else
            _ActiveStationInfo.WebServiceHost = My.Application.SharedWebServiceHost
        End If
        If _ActiveStationInfo.MyriadLog IsNot Nothing Then
            Dim station = _ActiveStationInfo.MyriadLog.StationSettings
        End If


        ' Registration comes only after every component is built, and nothing after this point
        ' returns False.
        My.Application.AddActiveStation(_ActiveStationInfo)

        ' Splitter stations with LogPlayout allowed connect to a remote split master after
        ' registration; only a manager of the concrete SplitManager type is handled, and other
        ' ISplitManager kinds are skipped.
        If My.Application.AllowedFeatures.LogPlayout Then
            If _ActiveStationInfo.StationInfo.StationType = StationInfo.StationTypeEnum.Splitter Then
                'need an adjustment to the connection to make it appear less temporemental
                Dim master As SplitManager = TryCast(_ActiveStationInfo.SplitManager, SplitManager)
                If master IsNot Nothing Then
                    'we have a client master and a client split
                    Dim splitSettingClass As StationSettings.SplitSettingsClass = currentSettings.Split
                    ' A connection is attempted only when the split settings ask to connect to the
                    ' split master; the master's Settings are filled in if they are still empty.
                    If splitSettingClass.ConnectToSplitMaster Then
                        If master.Settings Is Nothing Then
                            master.Settings = currentSettings.Split
                        End If
                        'this will only accur with LocalHost no ISP

                        Dim correctMasterAddress As Boolean = True
                        ' This is the same local-address test as for log client stations: a local
                        ' master address, or a local host with this profile's name, sets
                        ' correctMasterAddress to False, and no remote connection is then created
                        ' or requested.
                        If BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKLM,
                                                String.Concat(PlayoutSettingsCore.SharedHkcuRegistryKey,
                                                              "\ServiceConnections"),
                                                "UseProfileAsServiceAddressSuffix", 0) <> 0 AndAlso
                           currentSettings.Split.MasterComputerAddress.IndexOf("/",
                                                                               StringComparison.InvariantCultureIgnoreCase) >
                           0 Then
                            Dim addresses As String() =
                                    currentSettings.Split.MasterComputerAddress.Split("/"c)

                            If IsLocalIpAddress(addresses(0)) AndAlso
                               String.Equals(addresses(1), My.Application.SharedSettings.ProfileName,
                                             StringComparison.InvariantCultureIgnoreCase) Then
                                'to our own profile name so do not break connection
                                correctMasterAddress = False
                            End If
                        Else
                            If IsLocalIpAddress(currentSettings _
                                                              .Split.MasterComputerAddress) Then
                                correctMasterAddress = False
                            End If
                        End If

                        If correctMasterAddress Then
                            ' On first use a PlayoutManagerClient is created and connected by
                            ' master address and external reference; the connect is awaited, so it
                            ' finishes before RequestConnection below.
                            If master.RemoteSplitMasterConnection Is Nothing Then
                                'create the connection object
                                master.RemoteSplitMasterConnection =
                                    New GaldeLio.MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient(
                                        ClientApplicationTypeEnum.MyriadPlayout, LocationInfo.SoftwareTypeEnum.None)

                                Await master.RemoteSplitMasterConnection _
                                    .ConnectBySplitExternalReferenceAsync(splitSettingClass.MasterComputerAddress,
                                                                          splitSettingClass.ExternalReference,
                                                                          silentMode)
                            Else
                                ' An existing connection to a different server, compared ignoring
                                ' case, is only reported. It is not replaced, and
                                ' RequestConnection is still called on it.
                                If Not String.Equals(
                                    CType(master.RemoteSplitMasterConnection,
                                          GaldeLio.MyriadPlayoutCore6.Connections.SignalR.RemoteClientConnectionBase) _
                                        .ServerAddress, splitSettingClass.MasterComputerAddress,
                                    StringComparison.InvariantCultureIgnoreCase) Then
                                    Dim errorMessage As String =
                                            String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources _
                                               .ValueCannotConnectToRemoteMyriadPlayoutSplitStationOn1BecauseMyriadAlreadyConnectingTo2Text,
                                                       newStation.StationName, splitSettingClass.MasterComputerAddress,
                                                       CType(master.RemoteSplitMasterConnection,
                                                             GaldeLio.MyriadPlayoutCore6.Connections.SignalR.
                                                             RemoteClientConnectionBase).ServerAddress)
                                    If Not silentMode Then
                                        MessageBox _
                                           .Show(
                                               errorMessage, GetApplicationTitle(), MessageBoxButton.OK,
                                               MessageBoxImage.Exclamation)
                                    Else
                                        Console.WriteLine(errorMessage)
                                    End If
                                End If
                            End If
                            'now the object has been assigned connect 
                            'there are numberous variables that can control this
                            'it will connect to the master as this station is a split
                            master.RequestConnection(silentMode)
                        End If
                        'we now need to create the client master connection that connects back to the 'master part of the profile originating the client part
                    End If
                    splitSettingClass = Nothing
                End If
            End If
        End If
        _ActiveStationInfo = Nothing
        ' The shared host is told about the open even when the station has its own host; the
        ' null-conditional skips this when there is no shared host.
        My.Application.SharedWebServiceHost _
            ?.SendStationOpened(newStation)

        ' Message box suppression is lifted once a station has opened, unless the application was
        ' started silently from the command line.
        If Not myriadApp.CmdLineSilent Then
            myriadApp.SuppressApplicationMessageBoxes = False
        End If
        myriadApp = Nothing
        ExitMethod2(loc, "Completed")
        ' True means the station was registered; failures in the connection write, the split
        ' player start or the master connection along the way do not change this result.
        Return True
    End Function

End Class
