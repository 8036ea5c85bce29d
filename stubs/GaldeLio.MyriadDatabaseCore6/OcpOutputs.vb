' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' now-playing output (OCP) types that part 003 (the now-playing outputs daemon) reads its stations
' and outputs into: output and update enums, station and output settings, output status, the
' licence rule for outputs, and the OCP settings store. Settings are plain data; the OCP store keeps
' what is written in memory and reads back a copy (no SQL Server runs here). Output rules that belong
' to the licence refuse whatever is not allowed in standard mode.
Imports System.ComponentModel
Imports System.Data
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs

Namespace GaldeLio.MyriadDatabaseCore6.OCP

    Public Enum OutputTypeEnum
        None = 0
        OutputStudio = 1
        DAB = 2
        FileFtp = 3
        File = 3
        FileOutput = 3
        IpSerial = 4
        IpSerialOut = 4
        Http = 5
        HttpOut = 5
        GaldeLio = 6
        Myriad = 6
        DABify = 7
        ArqivaDAB = 8
        DirectoryBroadcastListener = 9
        SapTicode = 10
        BroadcastDotRadio = 11
        File_Ftp = 3
        FlacFile = 12
        Http_Post = 5
        Network = 13
        Serial = 4
        Unset = 0
    End Enum

    Public Enum ForceUpdateModeEnum
        None = 0
        Off = 0
        ForceUpdate
        AlwaysUpdate
        FullUpdateNow
        Force = FullUpdateNow
        All = FullUpdateNow
        Initialising = FullUpdateNow
        FullUpdateDelay
        UpdateSubOutputsOnly
        UpdateAndRotate
        RotateOnly
        UseAlternatingString
        UseAlternateStringWithLineFeed
    End Enum

    Public Enum UpdateStatusEnum
        OK = 0
        Good = 0
        Success = 0
        InProgress
        Delayed
        DelayedSent
        FaultedDelayed
        Failed
        [Error]
        NotConnected
        Connecting
        Connected
        NoData
        Cancelling
        Cancelled
    End Enum

    Public Enum OutputIsAllowedResultEnum
        Allowed
        Disallowed
        LimitReached
    End Enum

    Public Class OCPException
        Inherits Exception
        Public Property Title As String = ""
        Public Property Body As String = ""
        Public Sub New(message As String)
            MyBase.New(message)
            Title = message
        End Sub
        Public Sub New(title As String, body As String)
            MyBase.New(title)
            Me.Title = title
            Me.Body = body
        End Sub
    End Class

    ''' <summary>How many outputs of a type a station has (for the licence rule).</summary>
    Public Class OutputTypeSummaryInfo
        Public Property OutputType As OutputTypeEnum
        Public Property BaseOutputType As OutputTypeEnum
        Public Property OutputTypeReference As String = ""
    End Class

    ''' <summary>One station's OCP settings.</summary>
    Public Class OCPStationSettings
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property StationId As Integer
        Public Property StationReference As String = ""

        Private _IsEnabled As Boolean = True

        ''' <summary>Whether the station's outputs update; a change is raised through PropertyChanged (the station watches it).</summary>
        Public Property IsEnabled As Boolean
            Get
                Return _IsEnabled
            End Get
            Set(value As Boolean)
                If _IsEnabled = value Then Return
                _IsEnabled = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEnabled)))
            End Set
        End Property

        Public Property InstantUpdateIsEnabled As Boolean
        Public Property UpdateInterval As TimeSpan = TimeSpan.FromSeconds(5)
        Public Property LoggingPath As String = ""
        Public Property TurnOnTravelFlag As Boolean
        Public Property TravelFlagPrefix As String = ""
        Public Property TravelFlagTimeout As Integer = 300
        Public Property UpdateHttpOutputs As Boolean
        Public Property UpdateHttpOutputsPeriod As Integer
        Public Property UpdateSerialOutputs As Boolean
        Public Property UpdateSerialOutputsPeriod As Integer
        Public Property UpdateDabOutputs As Boolean
        Public Property UpdateDabOutputPeriod As Integer
        Public Property UpdateFileOutputs As Boolean
        Public Property UpdateFileOutputsPeriod As Integer
        Public Property UpdateOnPresenterChange As Boolean
        Public Property UpdateOnShowTitleChange As Boolean
        Public Property UpdateOnStartTimeChange As Boolean
        Public Property RemoveShowPresenterChevrons As Boolean
        Public Property BroadcastDotRadioAPIKey As String = ""
        Public Property FacebookAuthToken As String = ""
        Public Property FacebookPage As SocialMedia.FacebookPageDescriptor
        Public Property BlueskyIdentity As String = ""
        Public Property BlueskyPassword As String = ""
        Public Property BlueskyViaUrl As String = ""
        Public Property AddArtistsToBlueskyList As Boolean
        Public Property BlueskyArtistsListUri As String = ""
        Public Property RemoveArtistTitleChevrons As Boolean
        Public Property MissingImageFilename As String = ""

    End Class

    ''' <summary>The OCP settings store of a database: what is written is kept in memory and read back.</summary>
    Public Class OcpStorage

        Private ReadOnly _Stations As New Concurrent.ConcurrentDictionary(Of Integer, OCPStationSettings)

        ''' <summary>A copy of the station's OCP settings as written (new ones when none were), as a database read gives each caller its own.</summary>
        Public Function ReadStationSettingsAsync(stationId As Integer) As Task(Of OCPStationSettings)
            Dim settings As OCPStationSettings = Nothing
            If Not _Stations.TryGetValue(stationId, settings) Then settings = New OCPStationSettings With {.StationId = stationId}
            Return Task.FromResult(CloneObject.CloneEx(settings))
        End Function

        Public Function WriteStationSettingsAsync(stationId As Integer, settings As OCPStationSettings, Optional silentMode As Boolean = True) As Task(Of Boolean)
            _Stations(stationId) = settings
            Return Task.FromResult(True)
        End Function

    End Class

    Public NotInheritable Class OcpShared

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The output rule of the licence: pro mode allows every output; standard mode refuses the
        ''' GaldeLio web service, DABify and Arqiva outputs, and allows two file outputs and one of
        ''' each other type.
        ''' </summary>
        Public Shared Function IsOutputAllowed(isProMode As Boolean, existing As List(Of OutputTypeSummaryInfo), outputType As OutputTypeEnum,
                                               baseOutputType As OutputTypeEnum, outputTypeReference As String) As OutputIsAllowedResultEnum
            If isProMode Then Return OutputIsAllowedResultEnum.Allowed
            Select Case outputType
                Case OutputTypeEnum.GaldeLio, OutputTypeEnum.DABify, OutputTypeEnum.ArqivaDAB
                    Return OutputIsAllowedResultEnum.Disallowed
            End Select
            Dim limit = If(outputType = OutputTypeEnum.File, 2, 1)
            Dim count = If(existing, New List(Of OutputTypeSummaryInfo)).Where(Function(o) o.OutputType = outputType).Count
            Return If(count >= limit, OutputIsAllowedResultEnum.LimitReached, OutputIsAllowedResultEnum.Allowed)
        End Function

        ''' <summary>No cipher runs here: the stored text passes unchanged.</summary>
        Public Shared Function DecryptPassword(text As String) As String
            Return text
        End Function

        Public Shared Function GetDestinationTextFromOutputSettings(settings As OcpOutputSettingsBase, outputType As OutputTypeEnum) As String
            If settings Is Nothing Then Return ""
            Return If(settings.Name > "", settings.Name, outputType.ToString)
        End Function

        Public Shared Function GetImageBase64(fileName As String) As String
            If String.IsNullOrWhiteSpace(fileName) OrElse Not IO.File.Exists(fileName) Then Return ""
            Return Convert.ToBase64String(IO.File.ReadAllBytes(fileName))
        End Function

        ''' <summary>
        ''' Output settings from an [OcpOutputs] row: the settings class of the type, each setting read from the element of
        ''' its name (case aside) in the row's [Settings] XML; a row without settings gives the defaults.
        ''' </summary>
        Public Shared Function GetOutputSettingsFromDataReader(reader As IDataRecord, outputType As OutputTypeEnum) As OcpOutputSettingsBase
            Dim settings = CreateSettings(outputType)
            Dim xmlText = TryCast(reader("Settings"), String)
            If settings Is Nothing OrElse String.IsNullOrWhiteSpace(xmlText) Then Return settings
            Return PlainXml.SetFromElements(settings, settings.GetType, XElement.Parse(xmlText))
        End Function

        Public Shared Function CreateSettingsFromFile(outputType As OutputTypeEnum, file As cINIFile, Optional silentMode As Boolean = True) As OcpOutputSettingsBase
            Dim settings = CreateSettings(outputType)
            If settings IsNot Nothing Then
                settings.Name = file.ReadString("General", "Name", outputType.ToString)
                settings.SimpleTextFormat = file.ReadString("General", "Format", "")
            End If
            Return settings
        End Function

        Private Shared Function CreateSettings(outputType As OutputTypeEnum) As OcpOutputSettingsBase
            Select Case outputType
                Case OutputTypeEnum.DAB : Return New DABOutputSettings
                Case OutputTypeEnum.FileFtp : Return New FileFtpOutputSettings
                Case OutputTypeEnum.IpSerial : Return New IpSerialOutputSettings
                Case OutputTypeEnum.Http : Return New HttpOutputSettings
                Case OutputTypeEnum.GaldeLio : Return New GaldeLioOutputSettings
                Case OutputTypeEnum.DABify : Return New DABifyOutputSettings
                Case OutputTypeEnum.ArqivaDAB : Return New ArqivaDABOutputSettings
                Case Else : Return Nothing
            End Select
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.OCP.Outputs

    Public Class OcpOutputSettingsBase
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>Raises PropertyChanged for a setting that an output watches.</summary>
        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Property Name As String = ""
        Public Property BaseOutputType As OutputTypeEnum
        Public Property OutputTypeReference As String = ""
        Public Property AppendText As String = ""
        Public Property RequireCredentials As Boolean
        Public Property Username As String = ""
        Public Property Password As String = ""
        Public Property SimpleTextFormat As String = ""
        Public Property UpdateWhenEmpty As Boolean
        Public Property UpdateOnlyOnChange As Boolean
        Public Property SEImportedFrom As String
        Public Property AlternateStrings As New List(Of String)
        Public Property OnlySendAlternateStringWhenEmpty As Boolean
        Public Property UseMaxChars As Boolean
        Public Property MaxChars As Integer = 128
        Public Property LoggingPath As String = ""

    End Class

    Public Class HttpOutputSettings
        Inherits OcpOutputSettingsBase

        Public Enum HttpProtocolEnum
            HTTP
            HTTPS
        End Enum

        Public Enum HttpRequestTypeEnum
            [GET]
            POST
            PUT
        End Enum

        Public Property Host As String = ""
        Public Property Port As Integer = 80
        Public Property Protocol As HttpProtocolEnum
        Public Property Method As HttpRequestTypeEnum
        Public Property Url As String = ""
        Public Property UseQueryStringInPostMode As Boolean
        Public Property BearerToken As String = ""
        Public Property UseSendDelay As Boolean
        Public Property SendDelay As TimeSpan

        ''' <summary>Protocol, host, port and the URL's path and query as one address.</summary>
        Public ReadOnly Property UriBuilder As UriBuilder
            Get
                Dim builder As New UriBuilder(If(Protocol = HttpProtocolEnum.HTTPS, "https", "http"), Host, Port)
                Dim path = If(Url, "")
                Dim queryStart = path.IndexOf("?"c)
                If queryStart >= 0 Then
                    builder.Query = path.Substring(queryStart + 1)
                    path = path.Substring(0, queryStart)
                End If
                builder.Path = path
                Return builder
            End Get
        End Property

    End Class

    Public Class FileFtpFileSettings
        Public Property SourceFile As String = ""
        Public Property DestinationFile As String = ""
        Public Property SimpleTextFormat As String = ""

        Public Sub LoadFromXElement(el As XElement)
            SourceFile = XmlFn.ReadSettingFromXml(el, "sourceFile", "")
            DestinationFile = XmlFn.ReadSettingFromXml(el, "destinationFile", "")
            SimpleTextFormat = XmlFn.ReadSettingFromXml(el, "simpleText", "")
        End Sub

        Public Function ToXElement() As XElement
            Return New XElement("file", New XElement("sourceFile", SourceFile), New XElement("destinationFile", DestinationFile),
                                New XElement("simpleText", SimpleTextFormat))
        End Function
    End Class

    Public Class FileFtpOutputSettings
        Inherits OcpOutputSettingsBase

        Public Enum FtpProtocolEnum
            Ftp
            Sftp
        End Enum

        Public Enum TextEncodingEnum
            Ascii
            Utf7
            Utf8
            Utf16
            Utf32
            Utf = Utf8
        End Enum

        Public Property Files As New List(Of FileFtpFileSettings)
        Public Property CopyAdditionalFiles As Boolean = True
        Public Property OverwriteFiles As Boolean
        Public Property PublishToFtp As Boolean
        Public Property FtpServer As String = ""
        Public Property FtpPort As Integer = 21
        Public Property FtpProtocol As FtpProtocolEnum
        Public Property UsePassiveMode As Boolean = True
        Public Property UseProxyServer As Boolean
        Public Property ProxyServer As String = ""
        Public Property ProxyPort As Integer = 21
        Public Property TextEncoding As TextEncodingEnum = TextEncodingEnum.Utf8
    End Class

    Public Class IpSerialOutputSettings
        Inherits OcpOutputSettingsBase

        Public Enum IpSerialTypeEnum
            Serial
            TCPClient
            UDPClient
        End Enum

        Public Enum HandshakeTypeEnum
            None
            XOnXOff
            RequestToSend
            RequestToSendXOnXOff
        End Enum

        Public Property Mode As IpSerialTypeEnum
        Public Property ComPort As Integer = 1
        Public Property SerialSettings As String = "9600,0,8,1"
        Public Property Handshaking As HandshakeTypeEnum
        Public Property NetworkAddress As String = ""
        Public Property NetworkPort As Integer
        Public Property CloseAfterSend As Boolean
        Public Property DelayClose As Integer
        Public Property UseSlowSend As Boolean
        Public Property TravelActivateFormat As String = ""
        Public Property TravelDeactivateFormat As String = ""
    End Class

    Public Class DABOutputSettings
        Inherits OcpOutputSettingsBase
        Public Property Host As String = ""
        Public Property Port As Integer
        Public Property ServiceName As String = ""
    End Class

    Public Class ArqivaDABOutputSettings
        Inherits DABOutputSettings
    End Class

    Public Class DABifyOutputSettings
        Inherits OcpOutputSettingsBase
        Public Property NetworkAddress As String = ""
        Public Property StationId As String = ""
    End Class

    Public Class GaldeLioOutputSettings
        Inherits OcpOutputSettingsBase
        Public Property Url As String = ""
        Private _APIKey As String = ""
        Private _BRStationName As String = ""

        ''' <summary>The output watches the key (it looks the station name up) and the name (its destination text).</summary>
        Public Property APIKey As String
            Get
                Return _APIKey
            End Get
            Set(value As String)
                If _APIKey = value Then Return
                _APIKey = value
                OnPropertyChanged(NameOf(APIKey))
            End Set
        End Property

        Public Property BRStationName As String
            Get
                Return _BRStationName
            End Get
            Set(value As String)
                If _BRStationName = value Then Return
                _BRStationName = value
                OnPropertyChanged(NameOf(BRStationName))
            End Set
        End Property

        Public Property RemoveArtistTitleChevrons As Boolean
        Public Property UploadImages As Boolean
        Public Property UseSendDelay As Boolean
        Public Property SendDelay As TimeSpan
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.OCP.SocialMedia

    Public Class FacebookPageDescriptor
        Public Property PageId As Decimal
        Public Property PageName As String = ""
        Public Property AccessToken As String = ""
        Public Property ExpiryDateUtc As Date
        ''' <summary>The page as the station's status names it: its name.</summary>
        Public Overrides Function ToString() As String
            Return PageName
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Outputs

    ''' <summary>The result of an output's last update.</summary>
    Public Class OutputStatus
        Public Property Code As Integer
        Public Property Title As String = ""
        Public Property Body As String = ""
        Public Property Description As String = ""
        Public Sub New()
        End Sub
        Public Sub New(code As Integer, title As String, body As String)
            Me.Code = code
            Me.Title = title
            Me.Description = title
            Me.Body = body
        End Sub
    End Class

    Public Enum OutputStatusEnum
        OK = 0
        [Error] = 1
    End Enum

End Namespace
