' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: the
' playout engine settings base that part 001 (the playout engine daemon) derives its own
' PlayoutSettings from. Plain data. A profile is an XML file in the profile's local settings folder:
' loading reads it if it is there (else the defaults stand), saving writes it back.
Imports System.IO
Imports System.Xml.Linq
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6

    Public Enum QaeModeEnum
        NotSet = -1
        None = 0
        Auto = 1
        Live = 2
        Standby = 3
    End Enum

    Partial Public Class PlayoutSettingsCore

        Public Enum OpenOnStartupEnum
            None = 0
            LastStation = 1
            StationId = 2
            LastStationUsed = 3
        End Enum

        Private Shared ReadOnly _LastProfiles As New Dictionary(Of LocationInfo.SoftwareTypeEnum, String)
        Private Shared ReadOnly _LastQaeWasRunning As New Dictionary(Of LocationInfo.SoftwareTypeEnum, Boolean)
        Private Shared ReadOnly _LastHadOnAirControl As New Dictionary(Of LocationInfo.SoftwareTypeEnum, Boolean)

        Public Property MultiStationEnabled As Boolean
        Public Property LastStationId As Integer

        Public Shared Function GetLastProfile(softwareType As LocationInfo.SoftwareTypeEnum) As String
            Dim name As String = Nothing
            SyncLock _LastProfiles
                _LastProfiles.TryGetValue(softwareType, name)
            End SyncLock
            Return If(name, "")
        End Function

        Public Shared Sub SetLastProfile(softwareType As LocationInfo.SoftwareTypeEnum, profileName As String)
            SyncLock _LastProfiles
                _LastProfiles(softwareType) = profileName
            End SyncLock
        End Sub

        Public Shared Function GetLastQaeWasRunning(softwareType As LocationInfo.SoftwareTypeEnum) As Boolean
            Dim value As Boolean
            SyncLock _LastQaeWasRunning
                _LastQaeWasRunning.TryGetValue(softwareType, value)
            End SyncLock
            Return value
        End Function

        Public Shared Sub SetLastQaeWasRunning(softwareType As LocationInfo.SoftwareTypeEnum, value As Boolean)
            SyncLock _LastQaeWasRunning
                _LastQaeWasRunning(softwareType) = value
            End SyncLock
        End Sub

        Public Shared Function GetLastHadOnAirControl(softwareType As LocationInfo.SoftwareTypeEnum) As Boolean
            Dim value As Boolean
            SyncLock _LastHadOnAirControl
                _LastHadOnAirControl.TryGetValue(softwareType, value)
            End SyncLock
            Return value
        End Function

        Public Shared Sub SetLastHadOnAirControl(softwareType As LocationInfo.SoftwareTypeEnum, value As Boolean)
            SyncLock _LastHadOnAirControl
                _LastHadOnAirControl(softwareType) = value
            End SyncLock
        End Sub

    End Class

    ''' <summary>The settings of a playout engine profile.</summary>
    Public Class PlayoutEngineSettingsBase
        Inherits PlayoutSettingsCore

        Public Class EngineStartupSettings
            Public Property AutoOpenDatabase As Boolean
            Public Property InitialDatabase As String = ""
            Public Property AutoOpenStation As OpenOnStartupEnum
            Public Property InitialStationId As Integer
        End Class

        Public Class EngineConnectionsSettings
            Public Property ServiceHostHttpEnabled As Boolean
            Public Property CmdProcessorTcpListenerEnabled As Boolean
            Public Property CmdProcessorUdpListenerEnabled As Boolean
            Public Property RequireOpenApiReadKey As Boolean
            Public Property OpenApiReadKey As String = ""
            Public Property RequireOpenApiWriteKey As Boolean
            Public Property OpenApiWriteKey As String = ""
            Public Property EngineReference As Integer
            Public Property CmdProcessorTcpListenerPort As Integer
            Public Property CmdProcessorUdpListenerPort As Integer
            Public Property CmdProcessorSerialPortEnabled As Boolean
            Public Property CmdProcessorSerialPort As String = ""
        End Class

        Public Class QaeSettings
            Public Property ForceQaeMode As QaeModeEnum = QaeModeEnum.NotSet
        End Class

        Public Class MediaEngineConnectionSettings
            Public Property MediaEngineType As MediaEngine.PlayerTypeEnum
            Public Property RemoteEngineHostAddress As String = ""
            Public Property AutoCloseManuallyPlayedSongs As Boolean
        End Class

        Public Class MultiStationSettings
            Public Property Stations As New List(Of MultiStation.MultiStationSettings)
        End Class

        Public Class KeyboardSettings
            Public Property UseLegacyPlayerShortcuts As Boolean
        End Class

        Public ReadOnly Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Public Property ProfileName As String = "Profile1"
        Public Property Guid As Guid = Guid.NewGuid
        Public Property LastDatabase As String = ""
        Public Property DebugPath As String = ""
        Public Property DebugMode As Integer
        Public Property DebugAsynchronousWriteMode As Boolean
        Public Property LogToConsole As Boolean
        Public Property Startup As New EngineStartupSettings
        Public Property Connections As New EngineConnectionsSettings
        Public Property OnAirControl As New OnAirControl
        Public Property HardwareDeviceConnections As New Dictionary(Of Integer, Hardware.HardwareManagerBase.DeviceConnection)
        Public Property HardwareLineAssignments As New List(Of Hardware.HardwareManagerBase.LineAssignment)
        Public Property Qae As New QaeSettings
        Public Property MediaEngineConnection As New MediaEngineConnectionSettings
        Public Property MultiStation As New MultiStationSettings
        Public Property Keyboard As New KeyboardSettings

        Public ReadOnly Property ForceQaeMode As QaeModeEnum
            Get
                Return Qae.ForceQaeMode
            End Get
        End Property

        Public Sub New(softwareType As LocationInfo.SoftwareTypeEnum)
            _SoftwareType = softwareType
        End Sub

        ''' <summary>The profile's settings file: PlayoutSettings.xml in its local settings folder.</summary>
        Public Function GetSettingsFilename() As String
            Return Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(ProfileName), "PlayoutSettings.xml")
        End Function

        ''' <summary>Reads the profile's file if there is one; without one the defaults stand.</summary>
        Public Function LoadProfile(profileName As String, Optional silentMode As Boolean = True) As Boolean
            Me.ProfileName = If(String.IsNullOrEmpty(profileName), "Profile1", profileName)
            Dim fileName = GetSettingsFilename()
            Dim xDoc As XDocument
            Try
                xDoc = If(File.Exists(fileName), XDocument.Load(fileName), New XDocument(New XElement("PlayoutSettings")))
            Catch ex As Exception
                Return False
            End Try
            Return LoadSettingsFromXML(xDoc)
        End Function

        ''' <summary>Writes the profile's file.</summary>
        Public Function SaveProfile() As Boolean
            Dim root As New XElement("PlayoutSettings")
            If Not StoreSettingsIntoXML(root) Then Return False
            Try
                Dim fileName = GetSettingsFilename()
                Directory.CreateDirectory(Path.GetDirectoryName(fileName))
                root.Save(fileName)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Protected Overridable Function LoadSettingsFromXML(xDoc As XDocument) As Boolean
            Dim root = xDoc?.Root
            If root Is Nothing Then Return False
            Dim value = root.Element("LastDatabase")?.Value
            If value IsNot Nothing Then LastDatabase = value
            Dim guidValue As Guid
            If Guid.TryParse(root.Element("Guid")?.Value, guidValue) Then Guid = guidValue
            Return True
        End Function

        Protected Overridable Function StoreSettingsIntoXML(xml As XElement) As Boolean
            If xml Is Nothing Then Return False
            xml.Add(New XElement("Guid", Guid.ToString), New XElement("LastDatabase", LastDatabase))
            Return True
        End Function

        ''' <summary>Older profiles lived in the registry, which is not read here: nothing is found.</summary>
        Public Overridable Function LoadLegacyProfile(profile As String) As Boolean
            Return False
        End Function

        Public Overridable Sub FillMetricsStatistics(props As Dictionary(Of String, String))
            If props Is Nothing Then Return
            props("ProfileName") = ProfileName
            props("SoftwareType") = SoftwareType.ToString
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    ''' <summary>The playout settings a cloud station keeps as a vault secret (JSON).</summary>
    Public Class AzurePlayoutSettings
        Inherits GaldeLio.MyriadDatabaseCore6.AzureMethods.AzureAppSettingsBase

        Public Property ForceQaeMode As QaeModeEnum = QaeModeEnum.NotSet

    End Class

End Namespace
