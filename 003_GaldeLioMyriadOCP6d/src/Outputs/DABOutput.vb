' Pushes now-playing text to a DAB dynamic label server over a TCP connection. Startup opens the
' connection, the Connected event sends the client greeting, and each received line moves a stage
' machine through the version and service/password exchanges to the Connected stage.
' DoUpdateOutputWorkAsync builds the text from the format and alternate strings and stores it in
' _pendingUpdateText. It sends the text through UpdateDab at once when connected; otherwise the
' text waits until authentication succeeds, when the message handler sends it. When a logging path
' is set, each outgoing and incoming line is also appended to a daily log file.
#Region "Imports"

Imports System.Net.WebUtility
Imports System.Xml.Linq
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadDatabaseCore6.Outputs

Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.Formats
Imports GaldeLio.MyriadOCP6d.OCP
Imports OCPException = GaldeLio.MyriadDatabaseCore6.OCP.OCPException
#End Region

Namespace Outputs

Public Class DABOutput
    Inherits OcpOutputBase

#Region "Public Class"
    '' Commands:
    Public Const DABEndline As String = vbCr
    Private Const MaxDataLength = 150

    '' This is the version of the connection so if commands change we can
    '' differentiate between versions for what commands are available
    Public Const DABVersion As String = "1"
#End Region

#Region "Remote Control Stuff"
    ''' <summary>
    ''' Stripped from both ends of each reply so that NUL padding or spaces around "OK" or
    ''' "RS_DLS_SERVER" still match the reply constants.
    ''' </summary>
    Private TrimEmptyChars() As Char = {ChrW(0), " "c}
    Public Const RS_DLS_CLIENT As String = "RS_DLS_CLIENT"
    Public Const RS_DLS_SERVER As String = "RS_DLS_SERVER"
    Public Const RS_DLS_VERSION As String = "RS_DLS_VERSION"
    Public Const RS_DLS_OK As String = "OK"
    Public Const RS_DLS_FAIL As String = "FAIL"
    Public Const RS_DLS_SERVICENAME As String = "SERVICE" 'name
    Public Const RS_DLS_SERVICEPASSWORD As String = "PASSWORD" 'password, "" if no password
    Public Const RS_DLS_SET_DLS As String = "SET_DLS"

    Public Const RS_DLS_CLEAR_DLS As String = "CLEAR_DLS"
    Public Const RS_DLS_CLOSE_DLS As String = "CLOSE_DLS" 'closes TCP/IP connection
#End Region

    ''' <summary>
    ''' Names the reply the handler waits for next: DoConnect waits for RS_DLS_SERVER, DoVersion and
    ''' DoAuth wait for OK, and Connected checks replies to SET_DLS.
    ''' </summary>
    Private Enum DabServerStage
        None = 0
        DoConnect = 1
        DoVersion = 2
        DoAuth = 3
        Connected = 4
    End Enum

#Region "Declarations"
    Private Const DEF_TEXT_FORMAT As String = "[(<OCP_NOW_ITEMTYPE>=Song)<OCP_NOW_ITEMTITLE> by <OCP_NOW_ARTISTNAMES>...<OCP_NOW_NOTES>][(<OCP_NOW_ITEMTYPE>!=Song)<OCP_NOW_ITEMTITLE>]"

    Private ReadOnly _Random As Random = New Random
    Private WithEvents _connection As TCPConnection
    ''' <summary>
    ''' Set back to None on startup and on disconnect, so every new connection repeats the full
    ''' handshake.
    ''' </summary>
    Private _serverStage As DabServerStage
    ''' <summary>
    ''' Nothing means there is no update to send, and an empty string means the label should be
    ''' cleared. Writes are made under SyncLock Me.
    ''' </summary>
    Private _pendingUpdateText As String
    ''' <summary>
    ''' Cleared at the start of each update and set to an error by UpdateDab or the update method.
    ''' If it is still set when the update ends, it is thrown as an OCPException.
    ''' </summary>
    Private _status As OutputStatus
#End Region

#Region "New & Start/Stop"
    Public Sub New()
        Me.Settings = New DABOutputSettings
        Me.Settings.SimpleTextFormat = DEF_TEXT_FORMAT
        Me.Settings.OutputTypeReference = "DAB"
        Me.Settings.UpdateWhenEmpty = True
        Me.Settings.Name = "DAB"
        _connection = New TCPConnection(___BRDebug.DebugMode = DebugMode.Verbose)
        ' Incoming text is split into messages at carriage returns, so each reply reaches the
        ' handler as one line.
        _connection.MessageTerminator = DABEndline
    End Sub

    Public Overrides Sub StartupOutput()
        MyBase.StartupOutput()

        ' Reset before connecting so that a stage left over from an earlier session cannot skip
        ' the greeting.
        _serverStage = DabServerStage.None
        ' The connection is opened asynchronously; the handshake then continues from the
        ' connection events.
        _connection.StartConnectionAsync(Settings.Host, Settings.Port, True)
    End Sub

    Public Overrides Sub ShutdownOutput()
        MyBase.ShutdownOutput()

        _connection.StopConnection()
    End Sub
#End Region

#Region "Properties"
    Public Shadows Property Settings As DABOutputSettings
        Get
            Return CType(MyBase.Settings, DABOutputSettings)
        End Get
        Set(value As DABOutputSettings)
            MyBase.Settings = value
            NotifyPropertyChanged("Settings")
            NotifyPropertyChanged("DestinationText")

            Me.LastUpdateUtc = DateTime.MinValue
        End Set
    End Property

    Public Overrides ReadOnly Property OutputType As OutputTypeEnum
        Get
            Return OutputTypeEnum.DAB
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Called directly by the update method when already Connected, and by the message handler once
    ''' authentication returns OK.
    ''' </summary>
    Private Sub UpdateDab()
        '' Check connection
        If (_connection.CheckSocketConnected() = False) Then
            ' A dropped socket only records an error status here; the commands below are still
            ' sent.
            _status = New OutputStatus(OutputStatusEnum.Error, String.Format(Localisation.My.Resources.GeneralResources.NotConnectedToValueText, Settings.Host),
                                       String.Format(MyriadDatabaseCore6.My.Resources.OCPResources.ConnectionCouldNotBeMadeNetworkProblemOrNoDABServerListeningText, Settings.Host))
        End If


        '' Send commands
        If _pendingUpdateText = "" Then
            ' For empty text, SET_DLS is sent with a single space and then CLEAR_DLS, so the label
            ' is blanked rather than left unchanged.
            SendMessage($"{RS_DLS_SET_DLS} ")
            SendMessage($"{RS_DLS_CLEAR_DLS}")
        Else
            SendMessage($"{RS_DLS_SET_DLS} {_pendingUpdateText}")
        End If

        '' Reset pending message
        SyncLock Me
            ' Reset to Nothing so that a later successful authentication does not send the same
            ' text again.
            _pendingUpdateText = Nothing
        End SyncLock
    End Sub

    Public Overrides Sub LoadFromXElement(el As XElement)
        MyBase.LoadFromXElement(el)

        Settings.Host = ReadSettingFromXml(el, "host", "")
        ' The port defaults to 80 when the element is missing.
        Settings.Port = ReadSettingFromXml(el, "port", 80)
        Settings.ServiceName = ReadSettingFromXml(el, "serviceName", "")
        Settings.UseMaxChars = ReadSettingFromXml(el, "useMaxChars", True)
        Settings.MaxChars = ReadSettingFromXml(el, "maxChars", 128)
        Settings.SimpleTextFormat = ReadSettingFromXml(el, "", DEF_TEXT_FORMAT)

        '' Alternate Strings
        Dim whatsNewString As String = ReadSettingFromXml(el, "alternateStrings", "")
        ' The alternate strings are stored as one value joined with this separator. An empty value
        ' splits into a list holding one empty string.
        Settings.AlternateStrings = Split(whatsNewString, "##:7®@!").ToList
    End Sub

    ''' <summary>
    ''' Mirrors LoadFromXElement; the host and the format are written as CDATA so that any markup
    ''' characters survive.
    ''' </summary>
    Public Overrides Function ToXElement() As XElement
        Dim el As XElement = MyBase.ToXElement

        el.Add(ToXElementCData(Settings.Host, "host"))
        el.Add(XmlFn.ToXElement(Settings.Port, "port"))
        el.Add(XmlFn.ToXElement(Settings.ServiceName, "serviceName"))
        el.Add(XmlFn.ToXElement(Settings.UseMaxChars, "useMaxChars"))
        el.Add(XmlFn.ToXElement(Settings.MaxChars, "maxChars"))
        el.Add(ToXElementCData(Settings.SimpleTextFormat, "simpleTextFormat"))

        '' Alternates
        el.Add(ToXElementCData(Join(Settings.AlternateStrings.ToArray, "##:7®@!"), "alternateStrings"))

        Return el
    End Function

#Region "Methods"
    ''' <summary>
    ''' Writes the line to the per-service log before handing it to the connection, so a send is
    ''' logged even if it later fails.
    ''' </summary>
    Private Sub SendMessage(str As String)
        If Not String.IsNullOrWhiteSpace(Station.Settings.LoggingPath) Then
            Dim logPath = Station.Settings.LoggingPath
            logPath = IO.Path.Combine(logPath, $"DAB-{Settings.Host}-{Settings.ServiceName}")

            '' Never write the service password to the log
            Dim logText As String = str
            ' The authentication command is "SERVICE name", a CR, then "PASSWORD pass". Everything
            ' from the CR+PASSWORD marker onward is replaced, so "SERVICE radio\rPASSWORD abc" is
            ' logged as "SERVICE radio\rPASSWORD ****".
            Dim passwordIndex As Integer = If(logText, "").IndexOf($"{DABEndline}{RS_DLS_SERVICEPASSWORD} ", StringComparison.Ordinal)
            If passwordIndex >= 0 Then logText = $"{logText.Substring(0, passwordIndex)}{DABEndline}{RS_DLS_SERVICEPASSWORD} ****"

            Try
                If Not IO.Directory.Exists(logPath) Then
                    IO.Directory.CreateDirectory(logPath)
                End If

                ' There is one file per day, named yyyy-MM-dd.log, in a folder named after the
                ' host and service. Any logging error is swallowed so the send still happens.
                IO.File.AppendAllText(IO.Path.Combine(logPath, Now.ToString("yyyy-MM-dd") & ".log"), $"{DateTime.Now.ToLongTimeString()}: OUT: {logText}{Environment.NewLine}")
            Catch ex As Exception
            End Try
        End If

        _connection.SendMessage(str, True)
    End Sub

    ''' <summary>
    ''' Starts the handshake: the stage becomes DoConnect and the client greeting is sent.
    ''' </summary>
    Private Sub _connection_Connected(sender As TCPConnection, e As EventArgs) Handles _connection.Connected
        Return_DebugLine("TCPConnection Connected")

        _serverStage = DabServerStage.DoConnect
        SendMessage($"{RS_DLS_CLIENT}")
    End Sub

    ''' <summary>
    ''' Pending text is not cleared here, so it is sent only after a later handshake reaches
    ''' Connected.
    ''' </summary>
    Private Sub _connection_Disconnected(sender As TCPConnection, e As EventArgs) Handles _connection.Disconnected
        _serverStage = DabServerStage.None

        Return_DebugLine("TCPConnection Disconnected")
    End Sub

    Private Sub _connection_MessageReceived(sender As Object, e As TCPConnection.MessageEventArgs) Handles _connection.MessageReceived
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(e.MessageText)
        ' Each byte is shown in hex so that hidden characters, such as NUL or a stray line feed,
        ' can be seen in the debug output.
        Dim hexRepresentation As String = Join(bytes.Select(Function(b) $"0x{b:X2}").ToArray(), " ")

        Return_DebugLine($"ServerIP: {Settings.Host}, MessageText:({e.MessageText}), length:{e.MessageText.Length}, bytes:{hexRepresentation}, serverStage:{_serverStage}")

        If Not String.IsNullOrWhiteSpace(Station.Settings.LoggingPath) Then
            Dim logPath = Station.Settings.LoggingPath
            logPath = IO.Path.Combine(logPath, $"DAB-{Settings.Host}-{Settings.ServiceName}")
            Try
                If Not IO.Directory.Exists(logPath) Then
                    IO.Directory.CreateDirectory(logPath)
                End If

                IO.File.AppendAllText(IO.Path.Combine(logPath, Now.ToString("yyyy-MM-dd") & ".log"), $"{DateTime.Now.ToLongTimeString()}: IN : {e.MessageText}{Environment.NewLine}")
            Catch ex As Exception
            End Try
        End If

        Dim trimMessageText As String = e.MessageText.Trim(TrimEmptyChars)

        Return_DebugLine($"Stage:{_serverStage}")
        ' A reply that does not match the expected one leaves the stage unchanged. For example,
        ' FAIL during DoVersion is only written to the debug output, and the handshake stops
        ' there.
        Select Case _serverStage
            Case DabServerStage.DoConnect
                Return_DebugLine($"Stage:{_serverStage}")
                If trimMessageText = RS_DLS_SERVER Then
                    _serverStage = DabServerStage.DoVersion
                    SendMessage($"{RS_DLS_VERSION} {DABVersion}")
                End If

            Case DabServerStage.DoVersion
                Return_DebugLine($"Stage:{_serverStage}")
                If trimMessageText = RS_DLS_OK Then
                    Return_DebugLine($"MessageText is OK:({trimMessageText})")
                    _serverStage = DabServerStage.DoAuth
                    ' The service name and password go out in one send, separated by CR, so the
                    ' server receives them as two lines.
                    SendMessage($"{RS_DLS_SERVICENAME} {Settings.ServiceName}{DABEndline}{RS_DLS_SERVICEPASSWORD} {Settings.Password}")
                Else
                    Return_DebugLine($"MessageText not OK:({trimMessageText})")
                End If

            Case DabServerStage.DoAuth
                Return_DebugLine($"Stage:{_serverStage}")
                If trimMessageText = RS_DLS_OK Then
                    _serverStage = DabServerStage.Connected

                    '' We have a message to send, go do that now
                    If _pendingUpdateText IsNot Nothing Then
                        UpdateDab()
                    End If
                End If

            Case DabServerStage.Connected
                Return_DebugLine($"Stage:{_serverStage}")
                ' Once connected, any reply other than OK is treated as a rejected update and is
                ' written to the station log.
                If trimMessageText <> RS_DLS_OK Then
                    Station.Logging.Add(AppLogItemStruct.SourceTypeEnum.Output, $"DAB {Settings.Host}", String.Format(MyriadDatabaseCore6.My.Resources.OCPResources.ErrorUpdatingDABValueText, trimMessageText))
                    _status = New OutputStatus(OutputStatusEnum.Error, MyriadDatabaseCore6.My.Resources.OCPResources.ErrorUpdatingOutputText, trimMessageText)
                End If

            Case DabServerStage.None
                Return_DebugLine($"Stage:{_serverStage}")

        End Select
    End Sub

    Protected Overrides Async Function DoUpdateOutputWorkAsync(updateMode As ForceUpdateModeEnum, ct As Threading.CancellationToken) As Task
        ' There is no real awaiting, so the method runs synchronously and completes before it
        ' returns.
        Await Task.CompletedTask

        _status = Nothing

        Dim keywords As New List(Of String)(10)
        Dim ocpString As List(Of String) = Nothing
        Dim pTextT = OcpTagDecoder.OcpProcessString(Settings.SimpleTextFormat, Station, "", Nothing, OcpStringEncodingEnum.None)
        ' Empty text is kept as a candidate only when UpdateWhenEmpty is set, so it can compete
        ' with the alternate strings.
        If String.IsNullOrWhiteSpace(pTextT) Then
            If Settings.UpdateWhenEmpty Then
                keywords.Add(pTextT)
            End If
        Else
            keywords.Add(pTextT)
        End If

        '' Extra alternate string keywords
        Dim useAltString As Boolean = False
        ' Empty text always brings in the alternate strings, whatever the update mode or the
        ' OnlySendAlternateStringWhenEmpty setting.
        If String.IsNullOrWhiteSpace(pTextT) Then
            useAltString = True

        Else
            If Settings.OnlySendAlternateStringWhenEmpty Then
                useAltString = False
            Else
                Select Case updateMode
                    Case ForceUpdateModeEnum.UseAlternatingString, ForceUpdateModeEnum.UseAlternateStringWithLineFeed
                        useAltString = True

                    Case Else
                        useAltString = False
                End Select
            End If
        End If

        If useAltString Then
            Dim alternateStrings = GetValidAltStringsForDateTime(Settings.AlternateStrings, Now, ocpString)

            keywords.AddRange(alternateStrings)
        End If


        If keywords.Any Then
            '' Now pick a keyword
            Dim pTextR As String = ""
            ' The choice is uniform among all candidates. For example, with the main text and two
            ' alternates, each has a one-in-three chance.
            Dim index As Integer = _Random.Next(keywords.Count)
            If index < keywords.Count Then pTextR = UrlDecode(keywords(index))

            Dim appendText = UrlDecode(If(Settings.AppendText, ""))
            If Settings.UseMaxChars AndAlso Settings.MaxChars > 0 Then
                ' The chosen text is shortened so that it fits together with the appended text.
                ' With MaxChars 128 and an 8-character append, 120 characters are kept. If the
                ' append is longer than MaxChars, Max gives 0 and only the append is sent.
                pTextR = Left(pTextR, Max(0, Settings.MaxChars - Len(appendText)))
            End If
            pTextR &= appendText

            ' The same text is sent again only when UpdateOnlyOnChange is off.
            If pTextR <> LastUpdateText OrElse Not Settings.UpdateOnlyOnChange Then
                SyncLock Me
                    _pendingUpdateText = pTextR
                End SyncLock

                '' Have a message to send
                If _serverStage = DabServerStage.Connected Then
                    '' We are ready to send
                    UpdateDab()

                Else
                    ' The text stays pending and is sent automatically once the handshake reaches
                    ' Connected, but this update still reports an error.
                    _status = New OutputStatus(OutputStatusEnum.Error, String.Format(Localisation.My.Resources.GeneralResources.NotConnectedToValueText, Settings.Host), String.Format(MyriadDatabaseCore6.My.Resources.OCPResources.ConnectionCouldNotBeMadeNetworkProblemOrNoDABServerListeningText, Settings.Host))
                End If

                If _status IsNot Nothing Then
                    ' The error is raised as an exception so that the failed update reaches the
                    ' caller.
                    Throw New OCPException(_status.Description, "", _status.Body, 0)
                End If


            End If
        End If
    End Function
#End Region
End Class
End Namespace
