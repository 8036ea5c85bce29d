' Stand-in for the maker's GaldeLio.HardCoreClient6 library (client of the HardCore hardware
' server), which no registry serves: what part 006's hardware auto-setup calls. No hardware server
' runs here: connecting succeeds and the device list is empty.
Namespace GaldeLio.HardCoreClient6

    Public Enum HardwareReturnCodeEnum
        Success = 0
        Failed = 1
        Timeout = 2
    End Enum

    <Flags>
    Public Enum HardwareLineTypeEnum
        None = 0
        Play = 1
        Record = 2
    End Enum

    ''' <summary>Where the hardware server listens.</summary>
    Public Class ServerInfo
        Public Property Address As String = ""
        Public Property Port As Integer
        Public Property OpenTimeout As TimeSpan
    End Class

    ''' <summary>One line (input or output) of a device.</summary>
    Public Class HardwareLineInformation
        Public Property Index As Integer
        Public Property Type As HardwareLineTypeEnum
        Public Property Description As String = ""
    End Class

    ''' <summary>One device the server offers, with its lines.</summary>
    Public Class HardwareDeviceInformation
        Public Property Reference As Integer
        Public Property Description As String = ""
        Public Property Lines As New List(Of HardwareLineInformation)
    End Class

    ''' <summary>A client connection to the hardware server.</summary>
    Public Class Connection

        Public ReadOnly Property Server As ServerInfo
        Public ReadOnly Property ClientName As String
        Public ReadOnly Property IsConnected As Boolean

        Public Sub New(server As ServerInfo, clientName As String, userName As String, password As String)
            _Server = server
            _ClientName = clientName
        End Sub

        Public Function ConnectAsync() As Task(Of HardwareReturnCodeEnum)
            _IsConnected = True
            Return Task.FromResult(HardwareReturnCodeEnum.Success)
        End Function

        ''' <summary>No hardware server runs here: no devices.</summary>
        Public Function GetDevicesAsync() As Task(Of List(Of HardwareDeviceInformation))
            Return Task.FromResult(New List(Of HardwareDeviceInformation))
        End Function

        Public Function DisconnectAsync() As Task
            _IsConnected = False
            Return Task.CompletedTask
        End Function

    End Class

End Namespace
