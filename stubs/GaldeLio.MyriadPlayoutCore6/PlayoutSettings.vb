' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (playout settings and hardware line
' assignments), which no registry serves: what part 006 (the settings program) reads and edits.
' Plain data; a saved profile is kept in memory and read back by the next load of that profile.
Imports System.Collections.Concurrent
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Updates
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace GaldeLio.MyriadPlayoutCore6

    ''' <summary>Values shared by every playout settings profile.</summary>
    Partial Public Class PlayoutSettingsCore

        Public Shared Property SuppressSupportExpiredWarningUntilUtc As Date
        Public Shared ReadOnly Property SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6\Playout"

    End Class

    ''' <summary>One profile's playout settings.</summary>
    Partial Public Class PlayoutSettings

        Public Class StartupSettings
            Public Property AutoOpenDatabase As Boolean
            Public Property InitialDatabase As String = ""
        End Class

        Public Class ConnectionsSettings
            Public Property ServiceHostHttpEnabled As Boolean
        End Class

        Private Shared ReadOnly _Saved As New ConcurrentDictionary(Of String, PlayoutSettings)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Public Property ProfileName As String = "Profile1"
        Public Property Startup As New StartupSettings
        Public Property Connections As New ConnectionsSettings
        Public Property Updates As New MyriadUpdateSettings
        Public Property HardwareDeviceConnections As New Dictionary(Of Integer, HardwareManagerBase.DeviceConnection)
        Public Property HardwareLineAssignments As New List(Of HardwareManagerBase.LineAssignment)

        Public Sub New(softwareType As LocationInfo.SoftwareTypeEnum)
            _SoftwareType = softwareType
        End Sub

        ''' <summary>Reads the profile: what was last saved for it, or the defaults.</summary>
        Public Function LoadProfile(profileName As String, Optional silentMode As Boolean = True) As Boolean
            Me.ProfileName = If(String.IsNullOrEmpty(profileName), "Profile1", profileName)
            Dim saved As PlayoutSettings = Nothing
            If _Saved.TryGetValue(Me.ProfileName, saved) Then
                Startup = New StartupSettings With {.AutoOpenDatabase = saved.Startup.AutoOpenDatabase, .InitialDatabase = saved.Startup.InitialDatabase}
                Connections = New ConnectionsSettings With {.ServiceHostHttpEnabled = saved.Connections.ServiceHostHttpEnabled}
                Updates = saved.Updates
                HardwareDeviceConnections = New Dictionary(Of Integer, HardwareManagerBase.DeviceConnection)(saved.HardwareDeviceConnections)
                HardwareLineAssignments = New List(Of HardwareManagerBase.LineAssignment)(saved.HardwareLineAssignments)
            End If
            Return True
        End Function

        ''' <summary>Keeps these settings as the profile's saved ones.</summary>
        Public Function SaveProfile() As Boolean
            Dim copy As New PlayoutSettings(SoftwareType) With {
                .ProfileName = ProfileName,
                .Startup = New StartupSettings With {.AutoOpenDatabase = Startup.AutoOpenDatabase, .InitialDatabase = Startup.InitialDatabase},
                .Connections = New ConnectionsSettings With {.ServiceHostHttpEnabled = Connections.ServiceHostHttpEnabled},
                .Updates = Updates,
                .HardwareDeviceConnections = New Dictionary(Of Integer, HardwareManagerBase.DeviceConnection)(HardwareDeviceConnections),
                .HardwareLineAssignments = New List(Of HardwareManagerBase.LineAssignment)(HardwareLineAssignments)
            }
            _Saved(ProfileName) = copy
            Return True
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Hardware

    ''' <summary>A hardware device connection and the assignment of its lines to playout actions.</summary>
    Partial Public Class HardwareManagerBase

        Public Class DeviceConnection
            Public Property Description As String = ""
            Public Property ServerAddress As String = ""
            Public Property ServerPort As Integer
            Public Property DeviceReference As Integer
            Public Property DeviceConfiguration As GaldeLio.HardCoreClient6.HardwareDeviceInformation

            Public Function GetCopy() As DeviceConnection
                Return DirectCast(MemberwiseClone(), DeviceConnection)
            End Function
        End Class

        Partial Public Class LineAddress
            Public Property DeviceConnectionIndex As Integer
            Public Property LineIndex As Integer
        End Class

        ''' <summary>A device line and what it does (a status shown or a control acted on).</summary>
        Public Class LineAssignment
            Public Property Address As New LineAddress
            Public Property Item As Object

            Public Sub New(item As Object)
                Me.Item = item
            End Sub
        End Class

    End Class

    Partial Public Class HardwareManager
        Inherits HardwareManagerBase

        Public Shared Function GetCopyOfLineAssignment(assignment As LineAssignment) As LineAssignment
            If assignment Is Nothing Then Return Nothing
            Return New LineAssignment(assignment.Item) With {
                .Address = New LineAddress With {.DeviceConnectionIndex = assignment.Address.DeviceConnectionIndex, .LineIndex = assignment.Address.LineIndex}
            }
        End Function

    End Class

    ''' <summary>An on-air-control status shown on a line.</summary>
    Public Class OACStatus
        Public Enum DisplayEnum
            None = 0
            Record = 1
            Ancillary = 2
        End Enum
        Public Property Display As DisplayEnum
    End Class

    ''' <summary>A network status shown on a line.</summary>
    Public Class MyriadNetworkStatus
        Public Enum DisplayEnum
            None = 0
            ACBVio = 1
        End Enum
        Public Property Display As DisplayEnum
    End Class

    ''' <summary>A network control read from a line.</summary>
    Public Class MyriadNetworkControl
        Public Enum ActionEnum
            Ignore = 0
        End Enum
        Public Property Action As ActionEnum
    End Class

End Namespace
