' Runs the processor's inbound command channels (a TCP listener host, a UDP socket and a serial
' port) and tracks each command while it executes. Each Start method first tears down any existing
' channel of its kind, so calling it again replaces the channel instead of adding a second one.
' PerformCommand and PerformMediaItemCommand build a RunningCommandInfo and pass it to
' PerformCommandInternal. That method adds the info to the running lists, on the UI dispatcher
' when one exists, and runs the text on a thread-pool task. ExecutionerStatusChangeHandler later
' removes the info and writes a play log once the executioner leaves the Launched and Running
' states. Shared helpers resolve station ids against the application's active stations.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports GaldeLio.Common6.BRRegistry
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports Common = GaldeLio.Common6
Imports PlayoutStringResources = GaldeLio.MyriadPlayout6d.My.Resources.PlayoutStringResources
Imports GeneralResources = GaldeLio.MyriadPlayout6d.My.Resources.GeneralResources
Namespace Commands
Partial Public Class Processor
  Inherits ProcessorBase

#Region " TCP Listener "

  ''' <summary>
  ''' Any existing host is stopped first. A port of 0 therefore just turns TCP listening off,
  ''' leaving _TcpListenerHost as Nothing. The result is always True, so callers cannot detect a
  ''' failed startup from it.
  ''' </summary>
  Public Function StartTcpListener(listenTCPPort As Integer, connectionTimeout As TimeSpan) As Boolean
    MetricsWatcher.TrackEvent("StartTcpListener", Common.Metrics.GetPropertiesFromPairsArray("listenTcpPort", listenTCPPort.ToString()), Nothing)

    If _TcpListenerHost IsNot Nothing Then
      StopTcpListener()
    End If

    If listenTCPPort <> 0 Then
      _TcpListenerHost = New TCPListenerHost(listenTCPPort) With {.ConnectionTimeout = connectionTimeout, .WelcomeMessage = "+Connected to " & My.Application.Info.ProductName & " v" & My.Application.Info.Version.ToString()}
      _TcpListenerHost.Startup()
    End If

    Return True
  End Function

  ''' <summary>
  ''' Shutdown is called only when the host is not Idle, and the reference is dropped either way.
  ''' Calling this repeatedly is harmless, and it always returns True.
  ''' </summary>
  Public Function StopTcpListener() As Boolean
    If _TcpListenerHost IsNot Nothing Then
      If _TcpListenerHost.Status <> TCPListenerHost.StatusEnum.Idle Then
        _TcpListenerHost.Shutdown()
      End If
      _TcpListenerHost = Nothing
    End If
    Return True
  End Function

#End Region

#Region " UDP Listener"

  ''' <summary>
  ''' Any existing socket is stopped first, and port 0 leaves UDP off. Socket or bind errors are
  ''' reported through ___BRDebug rather than thrown, and True is returned regardless.
  ''' </summary>
  Public Function StartUdpClient(udpPort As Integer) As Boolean
    MetricsWatcher.TrackEvent("StartUdpClient", Common.Metrics.GetPropertiesFromPairsArray("listenUdpPort", udpPort.ToString()), Nothing)

    StopUdpClient()

    If udpPort <> 0 Then
      _UDPCancellationTokenSource = New CancellationTokenSource
      Try
        ' Address sharing and ReuseAddress only affect a socket if they are set before Bind, so
        ' these two lines must stay ahead of the Bind call.
        _UDPClient = New UdpClient(AddressFamily.InterNetwork) With {.ExclusiveAddressUse = False}
        _UDPClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        Dim udpListenEndpoint As New IPEndPoint(IPAddress.Any, udpPort)
        _UDPClient.Client.Bind(udpListenEndpoint)
        ' The receive loop is started without being awaited, so this method returns while
        ' receiving continues in the background. The token is how StopUdpClient ends that loop
        ' later.
        Call AcceptUdpConnectionsAsync(_UDPClient, _UDPCancellationTokenSource.Token)
      Catch ex As Exception
        ___BRDebug.ReportError(String.Format(PlayoutStringResources.SettingUpCommandProcessorToListenForUdpMessagesOnPort0Text, udpPort.ToString()), ex, False)
      End Try
    End If

    Return True
  End Function

  ''' <summary>
  ''' The token is cancelled before the socket is closed, so the receive loop is told to stop before
  ''' its socket disappears underneath it.
  ''' </summary>
  Public Function StopUdpClient() As Boolean
    'To stop it, we first call Cancellation on its token, then clean up
    'the UDP client and its socket (admittedly hacky-sacky)
    If _UDPCancellationTokenSource IsNot Nothing Then
      _UDPCancellationTokenSource.Cancel()
      _UDPCancellationTokenSource = Nothing
    End If
    If _UDPClient IsNot Nothing Then
      ' Close or Dispose failures are swallowed so that the field is always cleared and a later
      ' StartUdpClient can bind again.
      Try
        _UDPClient.Close()
        _UDPClient.Dispose()
      Catch ex As Exception
      End Try
      _UDPClient = Nothing
    End If
    Return True
  End Function

#End Region

#Region " Tcp Listener Host"

  ''' <summary>
  ''' Declared WithEvents so that the Handles clauses below attach automatically to whichever host
  ''' is assigned here.
  ''' </summary>
  Private WithEvents _TcpListenerHost As TCPListenerHost

  Private Sub _TcpListenerHost_ClientConnected(sender As TCPListenerHost, e As TCPListenerHost.ClientConnectedEventArgs) Handles _TcpListenerHost.ClientConnected
  End Sub

  Private Sub _TcpListenerHost_ClientDisconnected(sender As TCPListenerHost, e As TCPListenerHost.ClientConnectedEventArgs) Handles _TcpListenerHost.ClientDisconnected
  End Sub

#End Region

#Region " Serial Ports "

  ''' <summary>
  ''' WithEvents ties DataReceived to each new port assigned by StartSerialConnection.
  ''' </summary>
  Private WithEvents _SerialPort As SerialPort
  ''' <summary>
  ''' Holds text received after the last carriage return, so a command split across several
  ''' DataReceived events is reassembled before it is run.
  ''' </summary>
  Private _SerialBuffer As String = ""

  ''' <summary>
  ''' Normalises incoming text, appends it to _SerialBuffer, then takes off every complete
  ''' CR-terminated line. For example, a buffer reading "play 1" CRLF "st" becomes "play 1" CR "st".
  ''' "play 1" is queued and "st" waits for the next CR. SerialPort raises this event on a
  ''' background thread, not the UI thread.
  ''' </summary>
  Private Sub _SerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles _SerialPort.DataReceived

    Dim sin As String = _SerialPort.ReadExisting()
    sin = Replace(sin, Chr(21), "")
    ' CRLF is converted before bare LF, so a CRLF pair becomes a single CR rather than two.
    sin = Replace(sin, vbCrLf, vbCr)
    sin = Replace(sin, vbLf, vbCr)
    _SerialBuffer &= sin

    Dim cmds As New List(Of String)
    Dim crlfpos As Integer = _SerialBuffer.IndexOf(vbCr, StringComparison.CurrentCultureIgnoreCase)
    While crlfpos >= 0
      Dim commandline As String = _SerialBuffer.Substring(0, crlfpos)
      'remove that line from the buffer
      _SerialBuffer = _SerialBuffer.Substring(crlfpos + 1)
      ' A bare CR or a CRLF pair produces an empty line here, which is skipped.
      If commandline > "" Then
        Dim usCmd As String = commandline.ToLower()
        ' A request for help is answered straight away on the same port and is never queued as a
        ' command.
        If usCmd = "?" OrElse usCmd = "help" Then
          _SerialPort.WriteLine(ProcessorBase.GetAvailableCommandsText())
        Else
          cmds.Add(commandline)
        End If
      End If
      crlfpos = _SerialBuffer.IndexOf(vbCr, StringComparison.CurrentCultureIgnoreCase)
    End While

    If cmds.Count > 0 Then
      ' All complete lines from this read are sent as a single CRLF-joined batch, in the order
      ' they arrived.
      DoSerialCommandAsync(_SerialPort, String.Join(vbCrLf, cmds))
    End If

  End Sub

  ''' <summary>
  ''' An empty port name returns False and leaves any current connection untouched. Otherwise the
  ''' old port is closed and a new one is opened at 9600 baud, 8 data bits, no parity, 1 stop bit
  ''' and no handshake. With ReceivedBytesThreshold at 1, DataReceived fires as soon as any byte
  ''' arrives.
  ''' </summary>
  Public Function StartSerialConnection(portName As String) As Boolean
    Dim _method As DebugMode = DebugMode.Trace
    Const _params As String = ""
    ___BRDebug.EnterMethod2(_method, _params)
    MetricsWatcher.TrackEvent("StartSerialConnection", Common.Metrics.GetPropertiesFromPairsArray("portName", portName), Nothing)

    If String.IsNullOrEmpty(portName) Then
      ___BRDebug.ExitMethod("No portName")
      Return False
    End If

    StopSerialConnection()

    _SerialPort = New SerialPort()
    With _SerialPort
      .ReceivedBytesThreshold = 1
      .BaudRate = 9600
      .Parity = Parity.None
      .DataBits = 8
      .StopBits = StopBits.One
      .ReadBufferSize = 4096
      .WriteBufferSize = 4096
      .Handshake = Handshake.None

      ' The port name is set in its own Try so that an invalid name is reported separately from a
      ' failure to open.
      Try
        .PortName = portName
      Catch ex As Exception
        ___BRDebug.ReportError(Nothing, String.Format(PlayoutStringResources.SettingCommandProcessorSerialPortToUse0Text, portName), ex, True, False)
        ___BRDebug.ExitMethod("failed")
        Return False
      End Try

      ' ArgumentOutOfRangeException derives from ArgumentException, so it must be caught first.
      ' Otherwise a bad configuration would be reported as a missing COM port.
      Try
        .Open()
      Catch ex As UnauthorizedAccessException
        ___BRDebug.ReportError(Nothing, PlayoutStringResources.OpeningCommandProcessorSerialPortBecauseConnectionAlreadyInUseByAnotherApplicationText, ex, True, False)
        ___BRDebug.ExitMethod("failed")
        Return False
      Catch ex As ArgumentOutOfRangeException
        ___BRDebug.ReportError(Nothing, PlayoutStringResources.OpeningCommandProcessorSerialPortBecauseConfigurationNotValidText, ex, True, False)
        ___BRDebug.ExitMethod("failed")
        Return False
      Catch ex As ArgumentException
        ___BRDebug.ReportError(Nothing, PlayoutStringResources.OpeningCommandProcessorSerialPortBecauseComPortSpecifiedCannotBeFoundText, ex, True, False)
        ___BRDebug.ExitMethod("failed")
        Return False
      Catch ex As Exception
        ___BRDebug.ReportError(Nothing, PlayoutStringResources.OpeningCommandProcessorSerialPortText, ex, True, True)
        ___BRDebug.ExitMethod("failed")
        Return False
      End Try
    End With

    ___BRDebug.ExitMethod("Success")
    Return True
  End Function

  ''' <summary>
  ''' Close and Dispose errors are swallowed so that the field is cleared and the port can be
  ''' reopened.
  ''' </summary>
  Public Sub StopSerialConnection()
    If _SerialPort IsNot Nothing Then
      Try
        If _SerialPort.IsOpen Then _SerialPort.Close()
        _SerialPort.Dispose()
      Catch ex As Exception
      End Try
      Try
        _SerialPort = Nothing
      Catch ex As Exception
      End Try
    End If
  End Sub

#End Region

#Region " RunningCommands "

  ''' <summary>
  ''' Every tracked command is held here. Changes to both this list and the visible subset take a
  ''' lock on this collection, and they run on the dispatcher when one exists because the lists are
  ''' observable.
  ''' </summary>
  Private ReadOnly _RunningCommands As New ObservableCollection(Of RunningCommandInfo)
  Private ReadOnly _VisibleRunningCommands As New ObservableCollection(Of RunningCommandInfo)

  ''' <summary>
  ''' The minimum worker-thread count in the thread pool is raised to the registry value, which
  ''' defaults to 12, but never lowered. For example, a current minimum of 4 becomes 12 while 16 is
  ''' left alone. A value of 0 or less skips the change, and the completion-port minimum is kept as
  ''' it was.
  ''' </summary>
  Public Sub New()
    Dim oldWorkerThreads As Integer, oldCompletionPortThreads As Integer
    ThreadPool.GetMinThreads(oldWorkerThreads, oldCompletionPortThreads)
    Dim newMinWorkers As Integer
    newMinWorkers = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio", "MyriadPlayout.ThreadPool.MinimumWorkerThreads", 12)
    If newMinWorkers > 0 And oldWorkerThreads < newMinWorkers Then
      ThreadPool.SetMinThreads(newMinWorkers, oldCompletionPortThreads)
    End If
  End Sub

  Public ReadOnly Property VisibleRunningCommands As ObservableCollection(Of RunningCommandInfo)
    Get
      Return _VisibleRunningCommands
    End Get
  End Property

  ''' <summary>
  ''' Launched and Running are ignored; any other status is treated as finished. The matching info
  ''' is found by comparing its Executioner reference with the sender.
  ''' </summary>
  Private Sub ExecutionerStatusChangeHandler(sender As Executioner, e As ExecutionerBase.StatusEventArgs)
    Select Case e.Status

      Case ExecutionerBase.StatusEnum.Launched, ExecutionerBase.StatusEnum.Running 'Started running

      Case Else 'Finished

        Dim oldInfo As RunningCommandInfo
        SyncLock _RunningCommands
          oldInfo = _RunningCommands.Where(Function(ci) ci.Executioner Is sender).FirstOrDefault()
        End SyncLock
        If oldInfo IsNot Nothing Then
          Try
            With oldInfo
              ' If no start time was recorded, it is set to now. The duration is then close to
              ' zero and never negative.
              If .StartDateTimeUtc = Nothing Then .StartDateTimeUtc = DateTime.UtcNow
              .EndDateTimeUtc = DateTime.UtcNow
              ' A play log is written only for commands started from a media item. For example, a
              ' start at 10:00:00 and a finish at 10:00:05 give a PlayedDuration of 5 seconds.
              If oldInfo.MediaItem IsNot Nothing AndAlso My.Application.MediaEngine IsNot Nothing Then
                Dim logItem As New PlayLogItem(.MediaItem)
                logItem.StartDateTimeUtc = .StartDateTimeUtc
                logItem.EndDateTimeUtc = .EndDateTimeUtc
                logItem.PlayedDuration = (.EndDateTimeUtc - .StartDateTimeUtc)
                ' Only serial-port commands carry their SourceReference into the log entry's
                ' LogReference.
                If .Source = CommandSourceEnum.COM Then logItem.LogReference = .SourceReference
                logItem.ContentType = MediaContentTypesEnum.Export
                My.Application.MediaEngine.AddLocalPlayLog(logItem)
              End If
            End With
            ' Removal runs synchronously on the UI dispatcher when one exists, because the bound
            ' collections raise change events. Any failure in this block is swallowed.
            Dim removeCommand As Action =
              Sub()
                SyncLock _RunningCommands
                  _RunningCommands.Remove(oldInfo)
                  ' HasVisibleRunningCommands is raised only if the info was actually in the
                  ' visible list.
                  If VisibleRunningCommands.Remove(oldInfo) Then NotifyPropertyChanged("HasVisibleRunningCommands")
                End SyncLock
              End Sub
            If My.Application?.Dispatcher Is Nothing Then
              removeCommand()
            Else
              My.Application.Dispatcher.Invoke(removeCommand)
            End If
          Catch ex As Exception
          End Try
        End If
    End Select
  End Sub

  Public ReadOnly Property HasVisibleRunningCommands As Boolean
    Get
      Return (_VisibleRunningCommands.Count > 0)
    End Get
  End Property

  ''' <summary>
  ''' Blank text returns an executioner that is already Completed and is never added to the running
  ''' lists. Otherwise the info is built and passed on.
  ''' </summary>
  Protected Overrides Function PerformCommand(commandText As String, commandCaption As String, source As CommandSourceEnum, sourceReference As Integer) As ExecutionerBase
    Const _params As String = "commandText: {0}, commandCaption:{1}, source:{2}, sourceReference:{3} "
    Dim _method As DebugMode = DebugMode.Debug
    Dim parameters As String = String.Format(_params, If(commandText, ""), If(commandCaption, ""), source.ToString(), sourceReference.ToString())
    Dim invisible As Boolean
    Dim newInfo As RunningCommandInfo
    ___BRDebug.EnterMethod(_method, parameters)
    Try
      If String.IsNullOrWhiteSpace(commandText) Then
        Dim emptyExecutioner = New Executioner(Me) With {.Result = New PerformResult(PerformResult.ResultEnum.Completed), .Status = ExecutionerBase.StatusEnum.Completed}
        ___BRDebug.ExitMethod(_method, parameters, "Returning completed empty Executioner")
        Return emptyExecutioner
      End If

      newInfo = New RunningCommandInfo
      ' A flag of True adds the command to the visible list. It is set when there is a caption or
      ' when the text has more than one line after normalising line endings; for example, "a" CRLF
      ' "b" splits into 2 parts. A single line with no caption stays out of the visible list.
      If commandCaption > "" OrElse commandText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf).Count > 1 Then invisible = True
      newInfo.CommandText = commandText
      newInfo.CommandCaption = commandCaption
      newInfo.Source = source
      newInfo.SourceReference = sourceReference
    Finally
      ___BRDebug.ExitMethodIfNecessary(_method, parameters)
    End Try

    Return PerformCommandInternal(newInfo, invisible)
  End Function

  ''' <summary>
  ''' The start time is stamped and the info added to the running lists, then the executioner is
  ''' created and run. The executioner is returned at once, while the command may still be running.
  ''' </summary>
  Private Function PerformCommandInternal(newCommandInfo As RunningCommandInfo, addToVisible As Boolean) As ExecutionerBase
    Const _params As String = ""
    Dim _method As DebugMode = DebugMode.Debug
    Dim outerParameters As String = ""
    ___BRDebug.EnterMethod(_method, _params)
    Try
      With newCommandInfo
        ' The start time is set here, before the info is added to the lists or the command is
        ' started.
        .StartDateTimeUtc = DateTime.UtcNow
        Dim dispatcher = My.Application?.Dispatcher
        Try
          Dim addCommand As Action =
            Sub()
              SyncLock _RunningCommands
                _RunningCommands.Add(newCommandInfo)
                If addToVisible Then
                  _VisibleRunningCommands.Add(newCommandInfo)
                  NotifyPropertyChanged("HasVisibleRunningCommands")
                End If
              End SyncLock
            End Sub
          If dispatcher Is Nothing Then
            outerParameters = "Adding to UI (direct)"
            ___BRDebug.Append(_method, outerParameters)
            addCommand()
          Else
            outerParameters = "Adding to UI (via dispatcher)"
            ___BRDebug.Append(_method, outerParameters)
            dispatcher.Invoke(addCommand)

          End If
        Catch
        End Try

        ' The status handler is attached before the task starts, so a command that finishes
        ' quickly still gets removed and logged.
        .Executioner = New Executioner(Me)

        With .Executioner
          AddHandler .StatusChanged, AddressOf ExecutionerStatusChangeHandler
        End With

        outerParameters = "Creating internal command task"
        ___BRDebug.Append(_method, outerParameters)
        ' The task is not awaited or stored; the returned executioner is the only handle on the
        ' command's progress and result.
        Task.Run(
          Function()
            Return .Executioner.PerformCommandText(.CommandText)
          End Function)
      End With

    Finally
      ___BRDebug.ExitMethodIfNecessary(_method, _params)
    End Try

    Return newCommandInfo.Executioner
  End Function

  ''' <summary>
  ''' The caption "Media " &amp; MediaId is never empty, so media commands are always added to the
  ''' visible list. Setting MediaItem is what makes the finish handler write a play log.
  ''' </summary>
  Public Overrides Function PerformMediaItemCommand(item As MediaItem, source As CommandSourceEnum, sourceReference As Integer) As ExecutionerBase
    Const _params As String = "commandText: {0}, source:{1}, sourceReference:{2} "
    Dim _method As DebugMode = DebugMode.Debug
    Dim parameters As String = String.Format(_params, If(item IsNot Nothing, item.ToString, ""), source.ToString(), sourceReference.ToString())
    Dim invisible As Boolean
    Dim newInfo As RunningCommandInfo
    ___BRDebug.EnterMethod(_method, parameters)
    Try
      If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.CommandText) Then
        Dim emptyExecutioner = New Executioner(Me) With {.Result = New PerformResult(PerformResult.ResultEnum.Completed), .Status = ExecutionerBase.StatusEnum.Completed}
        ___BRDebug.ExitMethod(_method, parameters, "Returning completed empty Executioner")
        Return emptyExecutioner
      End If

      newInfo = New RunningCommandInfo
      With newInfo
        .CommandCaption = "Media " & item.MediaId
        .CommandText = item.CommandText
        .MediaItem = item
        If .CommandCaption > "" OrElse .CommandText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf).Count > 1 Then invisible = True
        .Source = source
        .SourceReference = sourceReference

      End With
    Finally
      ___BRDebug.ExitMethodIfNecessary(_method, parameters)
    End Try

    Return PerformCommandInternal(newInfo, invisible)
  End Function

#End Region

#Region " Misc Helper Functions "

  ''' <summary>
  ''' Numeric text is parsed with Val and then CInt, so "3.7" gives 4. Empty or non-numeric text
  ''' gives -1, and so does the literal text "-1". When the flag is set and stations are active, -1
  ''' is replaced by the key of the first entry in ActiveStations. Otherwise -1 is returned.
  ''' </summary>
  Public Shared Function GetStationId(parameterValue As String, returnFirstOpenIfNotSpecified As Boolean) As Integer
    Dim stationId As Integer = -1
    Try
      If parameterValue > "" AndAlso IsNumeric(parameterValue) Then stationId = CInt(Val(parameterValue))
    Catch ex As Exception
    End Try
    If stationId = -1 AndAlso Not returnFirstOpenIfNotSpecified Then Return stationId
    If stationId = -1 AndAlso My.Application.ActiveStations.Count > 0 Then stationId = My.Application.ActiveStations.FirstOrDefault().Key
    Return stationId
  End Function

  ''' <summary>
  ''' Returns Nothing when the resolved id is not an active station, including the case of -1 when
  ''' no station is active.
  ''' </summary>
  Public Shared Function GetActiveStation(parameterValue As String) As ActiveStationInfo
    Dim stationId As Integer = GetStationId(parameterValue, True)
    Dim activestation As ActiveStationInfo = Nothing
    If Not My.Application.ActiveStations.TryGetValue(stationId, activestation) Then Return Nothing
    Return activestation
  End Function

  ''' <summary>
  ''' Gives a comma-joined list of the enabled station ids. If stations exist but none is enabled,
  ''' the result is an empty string rather than the "none" text.
  ''' </summary>
  Public Function GetValidStationIdsString() As String
    If My.Application.MyriadDatabase Is Nothing Then Return GeneralResources.NoneWithBracketsText
    If My.Application.MyriadDatabase.Stations.Count = 0 Then Return GeneralResources.NoneWithBracketsText
    Return String.Join(",", My.Application.MyriadDatabase.Stations.Values.Where(Function(s) s.IsEnabled).Select(Function(s) s.StationId))
  End Function

#End Region

End Class
End Namespace
