' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6.UI library (playout WPF windows), which no
' registry serves: the playout settings and hardware settings windows that part 006 (the settings
' program) opens, and the debug set-up it passes on. Plain windows holding what they edit.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace GaldeLio.MyriadPlayoutCore6.UI

    Partial Public Class PlayoutCoreUIShared

        Public Shared Property DebugConfig As GaldeLio.Common6.DebugConfig

        Public Shared Sub SetDebugMode(config As GaldeLio.Common6.DebugConfig)
            DebugConfig = config
        End Sub

    End Class

    ''' <summary>Edits a profile's playout settings, including the debug mode.</summary>
    Public Class PlayoutSettingsWindow
        Inherits Window

        <Flags>
        Public Enum DisplaySettingsFlags
            Normal = 0
        End Enum

        Public ReadOnly Property ProfileName As String
        Public Property DebugMode As Integer
        Public Property DebugAsynchronousWriteMode As Boolean

        Public Sub New(profileName As String, flags As DisplaySettingsFlags)
            _ProfileName = profileName
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.UI.Hardware

    ''' <summary>A device connection as the hardware settings window lists it.</summary>
    Public Class DeviceConnectionViewModel

        Public ReadOnly Property Index As Integer
        Public ReadOnly Property DeviceConnection As HardwareManagerBase.DeviceConnection

        Public Sub New(index As Integer, deviceConnection As HardwareManagerBase.DeviceConnection)
            Me.Index = index
            Me.DeviceConnection = deviceConnection
        End Sub

    End Class

    ''' <summary>Edits the device connections and line assignments.</summary>
    Public Class HardwareSettingsWindow
        Inherits Window

        Public ReadOnly Property DeviceConnections As New ObservableCollection(Of DeviceConnectionViewModel)
        Public ReadOnly Property LineAssignments As New ObservableCollection(Of HardwareManagerBase.LineAssignment)

    End Class

End Namespace
