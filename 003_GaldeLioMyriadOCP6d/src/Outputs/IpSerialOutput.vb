Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports GaldeLio.MyriadCore6.Ocp
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.Formats

Namespace Outputs
  ''' <summary>
  ''' Sends the station's current text, built by OcpTagDecoder from the settings' format, to one
  ''' channel chosen by Settings.Mode: a serial port, a TCP connection or a UDP client.
  ''' DoUpdateOutputWorkAsync picks the text and SendStringAsync writes it after
  ''' AssertChannelOpenAsync has opened the channel on demand. The travel-flag methods push their
  ''' own decoded strings down the same path.
  ''' </summary>
  Public Class IpSerialOutput
    Inherits OcpOutputBase

    ''' <summary>
    ''' Created on the first serial send and then reused. AssertChannelOpenAsync reopens it when it
    ''' is closed or when ComPort no longer matches, and ShutdownOutput disposes it.
    ''' </summary>
    Private _serialPort As SerialPort
    ''' <summary>
    ''' Declared WithEvents so the Connected and Disconnected handlers below fire. It is created on
    ''' the first TCP send and dropped by ShutdownOutput.
    ''' </summary>
    Private WithEvents _tcpConnection As TCPConnection
    ''' <summary>
    ''' Built once, on the first UDP send, with the address and port set at that moment. Later
    ''' setting changes take effect only after ShutdownOutput clears it.
    ''' </summary>
    Private _udpClient As UdpClient
    ''' <summary>
    ''' Chooses which candidate string goes out on each update.
    ''' </summary>
    Private ReadOnly _Random As New Random()

    ''' <summary>
    ''' The last string delivered by the plain serial path or the TCP path. The Connected handler
    ''' compares it with LastUpdateText to decide whether to resend.
    ''' </summary>
    Private _lastSentText As String

    ''' <summary>
    ''' Has a count of one, so only one SendStringAsync writes to the channel at a time; other
    ''' callers wait their turn in WaitAsync.
    ''' </summary>
    Private ReadOnly _SendInProgressSemaphore As New SemaphoreSlim(1)
    ''' <summary>
    ''' True while a send holds the semaphore. The Connected handler reads it so a resend does not
    ''' queue behind a send that is already running.
    ''' </summary>
    Private _SendInProgress As Boolean

    ''' <summary>
    ''' Joins AlternateStrings into one XML value and splits them apart again on load. An alternate
    ''' string that contains this text would come back as two strings.
    ''' </summary>
    Private Const ALT_STRINGS_SEP As String = "##:7®@!"

    Sub New()
      ' The default format has two bracketed parts guarded by opposite tests of OCP_NOW_ITEMTYPE
      ' against Song. Only the first part carries artist names and notes.
      Settings = New IpSerialOutputSettings() With {.SimpleTextFormat = "[(<OCP_NOW_ITEMTYPE>=Song)<OCP_NOW_ITEMTITLE> by <OCP_NOW_ARTISTNAMES>...<OCP_NOW_NOTES>][(<OCP_NOW_ITEMTYPE>!=Song)<OCP_NOW_ITEMTITLE>]",
                                                    .OutputTypeReference = "IP/Serial", .Name = "IP/Serial"}
    End Sub

    Public Overrides Sub StartupOutput()
      MyBase.StartupOutput()
    End Sub

    Public Overrides Sub ShutdownOutput()
      ' The field is closed, disposed and cleared, so the next serial send builds a new port in
      ' AssertChannelOpenAsync.
      _serialPort?.Close()
      _serialPort?.Dispose()
      _serialPort = Nothing

      ' With the connection stopped and dropped, the next TCP send creates a new TCPConnection and
      ' connects again.
      _tcpConnection?.StopConnection()
      _tcpConnection = Nothing

      _udpClient?.Dispose()
      _udpClient = Nothing

      MyBase.ShutdownOutput()
    End Sub

    Public Overrides ReadOnly Property OutputType As OutputTypeEnum
      Get
        Return OutputTypeEnum.IpSerial
      End Get
    End Property


    ''' <summary>
    ''' Shadows the base Settings with the IP/serial type while keeping the value in the base. The
    ''' getter converts the base value back, so it relies on the base holding an
    ''' IpSerialOutputSettings, as the constructor sets.
    ''' </summary>
    Public Shadows Property Settings As IpSerialOutputSettings
      Get
        Return MyBase.Settings
      End Get
      Set(value As IpSerialOutputSettings)
        MyBase.Settings = value
        NotifyPropertyChanged(NameOf(Settings))
        NotifyPropertyChanged(NameOf(DestinationText))
        ' Setting LastUpdateUtc to Date.MinValue clears the record of the last update after the
        ' settings change.
        LastUpdateUtc = Date.MinValue
      End Set
    End Property

    Protected Overrides Sub DoOnCancelled()
      ' Only the TCP channel is stopped on cancel. Serial and UDP channels stay as they are until
      ' ShutdownOutput.
      _tcpConnection?.StopConnection()
    End Sub

    Public Overrides Sub LoadFromXElement(el As XElement)
      MyBase.LoadFromXElement(el)

      With Settings
        .Mode = XmlFn.ReadSettingFromXml(Of IpSerialOutputSettings.IpSerialTypeEnum)(el, "mode", IpSerialOutputSettings.IpSerialTypeEnum.Serial)
        ' A comma list of baud rate, parity flag, data bits and stop bits, parsed in
        ' AssertChannelOpenAsync.
        .SerialSettings = XmlFn.ReadSettingFromXml(el, "serialSettings", "9600,0,8,1")
        .ComPort = XmlFn.ReadSettingFromXml(el, "comPort", "")
        .Handshaking = XmlFn.ReadSettingFromXml(Of IpSerialOutputSettings.HandshakeTypeEnum)(el, "handshaking", IpSerialOutputSettings.HandshakeTypeEnum.None)

        .NetworkAddress = XmlFn.ReadSettingFromXml(el, "networkAddress", "")
        .NetworkPort = XmlFn.ReadSettingFromXml(Of Integer)(el, "networkPort", 1)
        .CloseAfterSend = XmlFn.ReadSettingFromXml(Of Boolean)(el, "closeAfterSend", False)

        Dim sAltStrings As String = XmlFn.ReadSettingFromXml(el, "alternateStrings", "")
        ' The alternate strings are stored as one joined value. This Split must match the Join in
        ' ToXElement.
        .AlternateStrings = Split(sAltStrings, ALT_STRINGS_SEP).ToList()
        .OnlySendAlternateStringWhenEmpty = XmlFn.ReadSettingFromXml(Of Boolean)(el, "sendAlternateStringsWhenEmpty", True)

        ' The travel formats are stored URL-encoded and decoded with UrlDecode before sending, so
        ' %0D%0A in these defaults becomes a carriage return and a line feed.
        .TravelActivateFormat = XmlFn.ReadSettingFromXml(el, "travelActivateFormat", "TA=1%0D%0A")
        .TravelDeactivateFormat = XmlFn.ReadSettingFromXml(el, "travelDeactivateFormat", "TA=0%0D%0A")

        ' MaxChars includes the appended text; see the trimming in DoUpdateOutputWorkAsync.
        .MaxChars = XmlFn.ReadSettingFromXml(Of Integer)(el, "maxChars", 64)
        .UseMaxChars = XmlFn.ReadSettingFromXml(Of Boolean)(el, "useMaxChars", False)
        .UseSlowSend = XmlFn.ReadSettingFromXml(Of Boolean)(el, "useSlowSend", False)

        .DelayClose = XmlFn.ReadSettingFromXml(Of Boolean)(el, "delayClose", False)

      End With

    End Sub

    ''' <summary>
    ''' Writes the same element names that LoadFromXElement reads, so the two must change together.
    ''' Free-text values go into CDATA sections.
    ''' </summary>
    Public Overrides Function ToXElement() As XElement
      Dim el As XElement = MyBase.ToXElement()

      el.Add(XmlFn.ToXElement(Settings.Mode, "mode"))
      el.Add(XmlFn.ToXElementCData(Settings.SerialSettings, "serialSettings"))
      el.Add(XmlFn.ToXElement(Settings.ComPort, "comPort"))
      el.Add(XmlFn.ToXElement(Settings.Handshaking, "handshaking"))

      el.Add(XmlFn.ToXElementCData(Settings.NetworkAddress, "networkAddress"))
      el.Add(XmlFn.ToXElement(Settings.NetworkPort, "networkPort"))
      el.Add(XmlFn.ToXElement(Settings.CloseAfterSend, "closeAfterSend"))

      el.Add(XmlFn.ToXElementCData(Join(Settings.AlternateStrings.ToArray(), ALT_STRINGS_SEP), "alternateStrings"))
      el.Add(XmlFn.ToXElement(Settings.OnlySendAlternateStringWhenEmpty, "sendAlternateStringsWhenEmpty"))

      el.Add(XmlFn.ToXElementCData(Settings.TravelActivateFormat, "travelActivateFormat"))
      el.Add(XmlFn.ToXElementCData(Settings.TravelDeactivateFormat, "travelDeactivateFormat"))

      el.Add(XmlFn.ToXElement(Settings.MaxChars, "maxChars"))
      el.Add(XmlFn.ToXElement(Settings.UseMaxChars, "useMaxChars"))
      el.Add(XmlFn.ToXElement(Settings.UseSlowSend, "useSlowSend"))
      el.Add(XmlFn.ToXElement(Settings.DelayClose, "delayClose"))

      Return el

    End Function


    ''' <summary>
    ''' Only logs. A dropped connection is reopened on the next send through AssertChannelOpenAsync.
    ''' </summary>
    Private Sub _tcpConnection_Disconnected(sender As TCPConnection, e As EventArgs) Handles _tcpConnection.Disconnected
      EnterMethod2(DebugMode.Ocp, String.Format("({0})", DestinationText))
      ExitMethod2(DebugMode.Ocp, String.Format("({0})", DestinationText))
    End Sub

    ''' <summary>
    ''' Builds one string from the now-playing format and the alternate strings, then sends it
    ''' unless it is blank and not allowed, or unchanged and only changes are wanted. It can then
    ''' close the channel.
    ''' </summary>
    Protected Overrides Async Function DoUpdateOutputWorkAsync(updateMode As ForceUpdateModeEnum, ct As Threading.CancellationToken) As Task
      EnterMethod2(DebugMode.Ocp, String.Format("({0}) updateMode:{1}", DestinationText, updateMode))

      ' Network destinations are checked only while AzureStorage reports a connection. Serial mode
      ' never takes part in this check.
      If AzureStorage.IsConnected AndAlso (Settings.Mode <> IpSerialOutputSettings.IpSerialTypeEnum.Serial) Then
        Try
          ' Outputs whose base type is GaldeLio and whose reference starts with BR skip the
          ' address check.
          If Settings.BaseOutputType = OutputTypeEnum.GaldeLio AndAlso Settings.OutputTypeReference > "" AndAlso
           Settings.OutputTypeReference.StartsWith("BR", StringComparison.InvariantCultureIgnoreCase) Then
            'skip the check
          Else
            Dim networkAddress As String = Settings.NetworkAddress
            ' A local address is refused before any DNS lookup is made.
            If IsLocalIpAddress(networkAddress) Then
              Dim message = My.Resources.OCPResources.OCPCannotSendIPRequestToLocalMachineText
              Throw New OCPException(My.Resources.GeneralResources.UnauthorisedText, message, message, 0)
            End If

            ' Every resolved address is tested, so one private address among several rejects the
            ' whole host.
            Dim addresses = Await Dns.GetHostAddressesAsync(networkAddress)
            If addresses IsNot Nothing Then
              For Each addr In addresses
                If IsPrivateNetworkAddress(addr) Then
                  Dim message = My.Resources.OCPResources.OCPCannotSendIPRequestToLocalNetworkText
                  Throw New OCPException(My.Resources.GeneralResources.UnauthorisedText, message, message, 0)
                End If
              Next
            End If
          End If
        Catch ex As SocketException
        Catch ex As OCPException
          ' Only OCPException leaves this block. Socket errors and any other exception from the
          ' lookup are swallowed, and the update carries on.
          Throw
        Catch ex As Exception
        End Try
      End If

      ' Starts as Nothing and is handed to the tag decoder and then to
      ' GetValidAltStringsForDateTime.
      Dim allTextToSend As List(Of String) = Nothing
      Dim allStrings As New List(Of String)(10)
      Dim allAuditInfo As New List(Of String)

      'get current strings
      Dim str As String = OcpTagDecoder.OcpProcessString(Settings.SimpleTextFormat, Station, "", allTextToSend)

      ' A blank result stays a candidate only when UpdateWhenEmpty is set.
      If String.IsNullOrWhiteSpace(str) Then
        'empty
        If Settings.UpdateWhenEmpty Then allStrings.Add(str)
      Else
        'update the web server string
        Dim encodedString As String = (str & "").Replace("+", System.Net.WebUtility.UrlEncode("+"))
        ' Plus signs were replaced by %2B so that the UrlDecode below, which turns + into a space,
        ' gives them back. For example, "A+B" becomes "A%2BB" and decodes to "A+B".
        allStrings.Add(encodedString)
      End If

      'Add alt strings
      Dim UseAltStrings As Boolean = False
      ' Alternates join the candidates when the text is blank. They also join when they are not
      ' restricted to blank text and the update mode is AlwaysUpdate or ForceUpdate.
      If String.IsNullOrWhiteSpace(str) Then
        UseAltStrings = True
      ElseIf Settings.OnlySendAlternateStringWhenEmpty Then
        UseAltStrings = False
      Else
        Select Case updateMode
          Case ForceUpdateModeEnum.AlwaysUpdate, ForceUpdateModeEnum.ForceUpdate
            UseAltStrings = True
          Case Else
            UseAltStrings = False
        End Select
      End If
      If UseAltStrings Then
        allStrings.AddRange(GetValidAltStringsForDateTime(Settings.AlternateStrings, Now, allTextToSend))
      End If

      'build the text to send
      Dim curText As String = ""
      If allStrings.Any Then
        ' Next(count) returns a value from 0 to count-1, so every candidate is equally likely. For
        ' example, one main string plus two alternates gives each a one-in-three chance.
        Dim randomValue As Integer = _Random.Next(allStrings.Count)
        ' Decoding here turns URL escapes in the alternate strings into text, and turns %2B in the
        ' main string back into +.
        curText = System.Net.WebUtility.UrlDecode(allStrings(randomValue))
      End If

      'add append text and limit sizes
      Dim sAppendText As String = System.Net.WebUtility.UrlDecode(Settings.AppendText & "")
      If Settings.UseMaxChars AndAlso (Settings.MaxChars > 0) Then
        ' With MaxChars 64 and a 4-character append text, the body is cut to 60 and the total is
        ' 64. If the append text is longer than MaxChars, Max gives an empty body and the total
        ' can exceed MaxChars.
        curText = Left$(curText, Max(0, Settings.MaxChars - Len(sAppendText)))
      End If
      curText &= sAppendText

      ' The blank test comes after the append text is added, so a non-empty AppendText always
      ' passes it.
      If curText = "" AndAlso (Not Settings.UpdateWhenEmpty) Then
        'blank and not permitted to send blank 
        ExitMethod2(DebugMode.Ocp, String.Format("({0}) Exit - no text to send", DestinationText))
        Exit Function
      ElseIf curText = LastUpdateText AndAlso Settings.UpdateOnlyOnChange Then
        'no need to send the same text again and again - it does not update at the serial port
        ExitMethod2(DebugMode.Ocp, String.Format("({0}) Exit - text is same as previous message", DestinationText))
        Exit Function
      End If

      ' Recorded before the send, so a failed send still counts as LastUpdateText. The Connected
      ' handler resends it when it differs from _lastSentText.
      LastUpdateText = curText

      'Do the actual send
      Await SendStringAsync(curText)

      ' Closing after a send shuts the serial port or stops the TCP connection, with an extra 500
      ' ms wait first when DelayClose is set. The UDP client is left open. The next send reopens
      ' the channel.
      If Settings.CloseAfterSend Then
        Select Case Settings.Mode
          Case IpSerialOutputSettings.IpSerialTypeEnum.Serial
            If Settings.DelayClose Then Await Task.Delay(500)
            If _serialPort IsNot Nothing AndAlso _serialPort.IsOpen Then _serialPort.Close()
          Case IpSerialOutputSettings.IpSerialTypeEnum.TCPClient
            If Settings.DelayClose Then Await Task.Delay(500)
            _tcpConnection?.StopConnection()
          Case IpSerialOutputSettings.IpSerialTypeEnum.UDPClient
            'nothing to do
        End Select
      End If

      ExitMethod2(DebugMode.Ocp, String.Format("({0})", DestinationText))
    End Function

    ''' <summary>
    ''' Sends a string to the port. Doesn't block DoUpdate so we can clear travel flags
    ''' </summary>
    ''' <param name="str"></param>
    Public Async Function SendStringAsync(str As String) As Task
      ' Writes one string to the current channel. It opens the channel first, optionally logs the
      ' text to a daily file, and holds the semaphore throughout.
      EnterMethod2(DebugMode.Ocp, String.Format("({0})", DestinationText))
      ' Empty strings and a missing Station return before the semaphore is taken.
      If String.IsNullOrEmpty(str) Then
        ExitMethod2(DebugMode.Ocp, String.Format("({0}) Exit: No string to send", DestinationText))
        Exit Function
      ElseIf Station Is Nothing Then
        ExitMethod2(DebugMode.Ocp, String.Format("({0}) Exit: No Station object", DestinationText))
        Exit Function
      End If

      ' Waiting here serialises the update path, the travel-flag methods and the reconnect resend.
      Await _SendInProgressSemaphore.WaitAsync()
      Try
        _SendInProgress = True

        ' Opening inside the semaphore stops two concurrent sends from opening the same channel
        ' twice.
        Await AssertChannelOpenAsync()
        'add in some logging functionality to support some HQ guys trying to find bugs with comport systems
        If Not String.IsNullOrWhiteSpace(Station.Settings.LoggingPath) Then
          ' Logs go into a subfolder named for the mode plus the port or address, with one file
          ' per day named by the date. Write errors are swallowed so logging never blocks a send.
          Dim loggingPath = Station.Settings.LoggingPath

          Select Case Settings.Mode
            Case IpSerialOutputSettings.IpSerialTypeEnum.Serial
              loggingPath = Path.Combine(loggingPath, "Serial-" & Settings.ComPort)
            Case IpSerialOutputSettings.IpSerialTypeEnum.TCPClient
              loggingPath = Path.Combine(loggingPath, "TCP-" & Settings.NetworkAddress)
            Case IpSerialOutputSettings.IpSerialTypeEnum.UDPClient
              loggingPath = Path.Combine(loggingPath, "UDP-" & Settings.NetworkAddress)
          End Select
          Try
            If Not IO.Directory.Exists(loggingPath) Then IO.Directory.CreateDirectory(loggingPath)
            IO.File.AppendAllText(Path.Combine(loggingPath, Now.ToString("yyyy-MM-dd") & ".log"), Date.Now.ToLongTimeString() & ":" & WebUtility.UrlDecode(str) & Environment.NewLine)
          Catch ex As Exception
          End Try
        End If

        Select Case Settings.Mode
          Case IpSerialOutputSettings.IpSerialTypeEnum.Serial
            ' Slow send writes the serial text in 8-character slices. For example, 20 characters
            ' go out as 8, 8 and 4.
            If Settings.UseSlowSend Then
              Dim pos As Integer = 0
              While pos <= str.Length - 1
                Dim bytes = Encoding.Default.GetBytes(str.Substring(pos, Math.Min(8, str.Length - pos)))
                Dim sw = Stopwatch.StartNew()

                ' After each slice the loop spins until the output buffer is empty and at least
                ' 500 ms have passed, then pauses another 10 ms. Each slice therefore takes at
                ' least about 510 ms.
                _serialPort.Write(bytes, 0, bytes.Length)

                'wait for the buffer to clear
                Do
                Loop While _serialPort.BytesToWrite > 0 Or sw.Elapsed < TimeSpan.FromMilliseconds(500)

                Await Task.Delay(10)

                pos += 8
              End While
            Else
              Dim bytes = Encoding.Default.GetBytes(str)
              ' Only this plain serial path and the TCP path set _lastSentText.
              _serialPort.Write(bytes, 0, bytes.Length)
              _lastSentText = str
            End If
          Case IpSerialOutputSettings.IpSerialTypeEnum.TCPClient
            ' Uses the output's own cancellation token. A false result is turned into an
            ' IOException, so callers see the failure.
            Dim sendOk As Boolean = Await _tcpConnection.SendMessageAsync(str, True, CancellationToken.Token)
            If sendOk Then
              _lastSentText = str
            Else
              Throw New IOException(My.Resources.OCPResources.FailedToSendToTCPConnectionText)
            End If

            If Settings.UseSlowSend Then
              ' Slow send on TCP adds a 500 ms pause after the whole message.
              Await Task.Delay(500)
            End If
          Case IpSerialOutputSettings.IpSerialTypeEnum.UDPClient
            Dim bytes = Encoding.Default.GetBytes(str)
            ' The whole string goes out as one datagram to the address and port fixed when the
            ' client was built.
            Await _udpClient.SendAsync(bytes, bytes.Length)
        End Select
        Append("Completed.", DebugMode.Ocp, DebugIndent.None)
      Catch ex As Exception
        Append(String.Format("({0}) Exception during SendStringAsync '{1}' ", DestinationText, ex.ToString), DebugMode.Ocp, DebugIndent.None)
        ' Rethrown after logging, while the Finally block still releases the semaphore and clears
        ' the busy flag.
        Throw
      Finally
        _SendInProgress = False
        _SendInProgressSemaphore.Release()
        ExitMethod2(DebugMode.Ocp, String.Format("({0})", DestinationText))
      End Try
    End Function

    ''' <summary>
    ''' Makes sure the channel for the current mode is ready before a write. It reuses what is
    ''' already open and throws IOException or InvalidOperationException when it cannot.
    ''' </summary>
    Private Async Function AssertChannelOpenAsync() As Task
      'Open serial port if not currently open
      Append2(___BRDebug.DebugMode, String.Format("({0}) IpSerialOutput:AssertChannelOpenAsync ", DestinationText))

      Select Case Settings.Mode
        Case IpSerialOutputSettings.IpSerialTypeEnum.Serial
          ' An open port is reused only while its name still matches ComPort. Otherwise it is
          ' closed and reconfigured below.
          If _serialPort IsNot Nothing AndAlso _serialPort.IsOpen AndAlso _serialPort.PortName = Settings.ComPort Then
            Exit Select
          End If

          _serialPort?.Close()

          If _serialPort Is Nothing Then _serialPort = New SerialPort()

          _serialPort.PortName = Settings.ComPort
          ' With "9600,0,8,1": baud 9600, parity None (any value above 0 selects Even), 8 data
          ' bits and one stop bit. Missing fields keep the port's current values, and Val gives 0
          ' for text that is not a number.
          Dim sArray() As String = (Settings.SerialSettings & "").Split(","c)
          If sArray.GetUpperBound(0) >= 0 Then _serialPort.BaudRate = CInt(Val(sArray(0)))
          If sArray.GetUpperBound(0) >= 1 Then _serialPort.Parity = If(Val(sArray(1)) > 0, Parity.Even, Parity.None)
          If sArray.GetUpperBound(0) >= 2 Then _serialPort.DataBits = CInt(Val(sArray(2)))
          If sArray.GetUpperBound(0) >= 3 Then
            ' Stop-bit values other than 0, 1, 1.5 and 2 leave StopBits unchanged.
            Select Case Val(sArray(3))
              Case 0 : _serialPort.StopBits = StopBits.None
              Case 1 : _serialPort.StopBits = StopBits.One
              Case 1.5 : _serialPort.StopBits = StopBits.OnePointFive
              Case 2 : _serialPort.StopBits = StopBits.Two
            End Select
          End If

          ' Exceptions from Open reach SendStringAsync, which logs and rethrows them.
          _serialPort.Open()
        Case IpSerialOutputSettings.IpSerialTypeEnum.TCPClient
          If _tcpConnection Is Nothing Then
            ' Traffic logging is on only when the debug mode is Traffic. No message terminator is
            ' set.
            _tcpConnection = New TCPConnection(___BRDebug.DebugMode = DebugMode.Traffic) With {.MessageTerminator = Nothing}
            ' The start is not awaited. The loop below polls Status instead.
            _tcpConnection.StartConnectionAsync(Settings.NetworkAddress, Settings.NetworkPort, True)
          ElseIf _tcpConnection.Status <> TCPConnection.StatusEnum.Connected Then
            _tcpConnection.StopConnection()
            _tcpConnection.StartConnectionAsync(Settings.NetworkAddress, Settings.NetworkPort, True)
          End If
          ' Polls every 500 ms for up to 20 seconds, about 40 checks, and observes cancellation on
          ' each round.
          Dim timeout As Stopwatch = Stopwatch.StartNew()
          While timeout.Elapsed <= TimeSpan.FromSeconds(20) AndAlso _tcpConnection.Status <> TCPConnection.StatusEnum.Connected
            CancellationToken.Token.ThrowIfCancellationRequested()
            Await Task.Delay(500)
          End While
          If _tcpConnection.Status <> TCPConnection.StatusEnum.Connected Then Throw New IOException(String.Format(My.Resources.OCPResources.A20SecondTimeoutOccurredAttemptingToConnectToValueText, Settings.NetworkAddress, Settings.NetworkPort))
        Case IpSerialOutputSettings.IpSerialTypeEnum.UDPClient
          If _udpClient IsNot Nothing Then Exit Select

          _udpClient = New UdpClient(Settings.NetworkAddress, Settings.NetworkPort)
        Case Else
          Throw New InvalidOperationException(My.Resources.OCPResources.UnsupportedOutputModeText)
      End Select

      Await Task.CompletedTask

    End Function

    ''' <summary>
    ''' Decodes and tag-processes the activate format, then sends it. Failures are logged to the
    ''' station instead of being thrown.
    ''' </summary>
    Public Overrides Async Function SetTravelFlagAsync() As Task
      If Not String.IsNullOrWhiteSpace(Settings.TravelActivateFormat) Then
        Dim str As String = WebUtility.UrlDecode(Settings.TravelActivateFormat)

        'process the string and perform any <> substitutions 
        str = OcpTagDecoder.OcpProcessString(str, Station)
        Try
          ' SendStringAsync calls AssertChannelOpenAsync again, and that second call finds the
          ' channel already open.
          Await AssertChannelOpenAsync()
          Await SendStringAsync(str)

        Catch ex As AggregateException
          ' For an AggregateException, only the first inner exception's message is logged.
          Station.Logging.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.MediaStartStop, DestinationText,
                                                   String.Format(My.Resources.OCPResources.FailedToSetTravelFlagValueErrorText,
                                                                 ex.InnerExceptions(0).Message)))
        Catch ex As Exception
          Station.Logging.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.MediaStartStop, DestinationText,
                                                   String.Format(My.Resources.OCPResources.FailedToSetTravelFlagValueErrorText,
                                                                 ex.Message)))
        End Try
      End If
    End Function

    Public Overrides Async Function ClearTravelFlagAsync() As Task
      If Not String.IsNullOrWhiteSpace(Settings.TravelDeactivateFormat) Then
        Dim str As String = WebUtility.UrlDecode(Settings.TravelDeactivateFormat)

        'process the string and perform any <> substitutions 
        str = OcpTagDecoder.OcpProcessString(str,
                                             Station,
                                             "", Nothing)
        ' A whitespace-only result is not sent here. SetTravelFlagAsync hands such a result to
        ' SendStringAsync, which drops only an empty string.
        If Not String.IsNullOrWhiteSpace(str) Then
          Try
            Await AssertChannelOpenAsync()
            Await SendStringAsync(str)

          Catch ex As AggregateException
            Station.Logging.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.MediaStartStop, DestinationText,
                                                     String.Format(My.Resources.OCPResources.FailedToClearTravelFlagValueErrorText,
                                                                   ex.InnerExceptions(0).Message)))
          Catch ex As Exception
            Station.Logging.Add(New AppLogItemStruct(AppLogItemStruct.SourceTypeEnum.MediaStartStop, DestinationText,
                                                     String.Format(My.Resources.OCPResources.FailedToClearTravelFlagValueErrorText,
                                                                   ex.Message)))
          End Try
        End If
      End If

    End Function

    ''' <summary>
    ''' Declared Async Sub because it handles an event, so no caller can observe its exceptions;
    ''' that is why the resend swallows them.
    ''' </summary>
    Private Async Sub _tcpConnection_Connected(sender As TCPConnection, e As EventArgs) Handles _tcpConnection.Connected
      EnterMethod2(DebugMode.Ocp, String.Format("({0})", DestinationText))
      'The TCP connection is connected. Resend the last update text 
      If Not _SendInProgress AndAlso Not LastUpdateText = _lastSentText Then
        Try
          Await SendStringAsync(LastUpdateText)
        Catch ex As Exception
        End Try
      End If
      ExitMethod2(DebugMode.Ocp, String.Format("({0})", DestinationText))
    End Sub
  End Class

End Namespace
