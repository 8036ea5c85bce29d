' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the helpers part
' 003 (the now-playing outputs daemon) uses: a line-based TCP client (a small working one over
' TcpClient), an INI file reader, the settings cipher (no cipher here: text passes unchanged), the
' watcher's hourly timer and event tracking (nothing is sent).
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Linq

Namespace GaldeLio.Common6

    Public Enum ItemDescriptionTypeEnum
        Full
        ItemTypeOnly
    End Enum

    ''' <summary>A TCP client connection that sends text messages and raises each received line.</summary>
    Public Class TCPConnection

        Public Enum StatusEnum
            Disconnected
            Connecting
            Connected
        End Enum

        Public Class MessageEventArgs
            Inherits EventArgs
            Public Property MessageText As String = ""
            Public Sub New(text As String)
                MessageText = text
            End Sub
        End Class

        Public Event Connected(sender As TCPConnection, e As EventArgs)
        Public Event Disconnected(sender As TCPConnection, e As EventArgs)
        Public Event ConnectionException(sender As TCPConnection, exception As Exception)
        Public Event MessageReceived(sender As Object, e As MessageEventArgs)
        Public Event MessageSent(sender As Object, e As MessageEventArgs)

        Private _Client As TcpClient
        Private ReadOnly _LogAllMessages As Boolean

        ''' <summary>Appended to each message sent and splits what is received; Nothing sends the text as it is.</summary>
        Public Property MessageTerminator As String = vbCrLf
        Public Property Status As StatusEnum = StatusEnum.Disconnected

        Public Sub New(logAllMessagesToDebugFile As Boolean)
            _LogAllMessages = logAllMessagesToDebugFile
        End Sub

        Public Sub New(debugMode As DebugMode)
            _LogAllMessages = debugMode = DebugMode.Verbose
        End Sub

        Public Async Function StartConnectionAsync(host As String, port As Integer, silentMode As Boolean) As Task(Of Boolean)
            Status = StatusEnum.Connecting
            Try
                _Client = New TcpClient()
                Await _Client.ConnectAsync(host, port)
                Status = StatusEnum.Connected
                RaiseEvent Connected(Me, EventArgs.Empty)
                Dim unused = ReadLoopAsync(_Client)
                Return True
            Catch ex As Exception
                Status = StatusEnum.Disconnected
                RaiseEvent ConnectionException(Me, ex)
                Return False
            End Try
        End Function

        Private Async Function ReadLoopAsync(client As TcpClient) As Task
            Dim buffer(4095) As Byte
            Dim pending As String = ""
            Try
                Dim stream = client.GetStream()
                Do
                    Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length)
                    If count <= 0 Then Exit Do
                    pending &= Text.Encoding.UTF8.GetString(buffer, 0, count)
                    If String.IsNullOrEmpty(MessageTerminator) Then
                        RaiseEvent MessageReceived(Me, New MessageEventArgs(pending))
                        pending = ""
                    Else
                        Dim index = pending.IndexOf(MessageTerminator, StringComparison.Ordinal)
                        While index >= 0
                            RaiseEvent MessageReceived(Me, New MessageEventArgs(pending.Substring(0, index)))
                            pending = pending.Substring(index + MessageTerminator.Length)
                            index = pending.IndexOf(MessageTerminator, StringComparison.Ordinal)
                        End While
                    End If
                Loop
            Catch ex As Exception
            End Try
            If client Is _Client Then StopConnection()
        End Function

        Public Function CheckSocketConnected() As Boolean
            Return _Client IsNot Nothing AndAlso _Client.Connected AndAlso Status = StatusEnum.Connected
        End Function

        Public Async Function SendMessageAsync(message As String, Optional waitForSend As Boolean = True, Optional ct As CancellationToken = Nothing) As Task(Of Boolean)
            If Not CheckSocketConnected() Then Return False
            Try
                Dim bytes = Text.Encoding.UTF8.GetBytes(message & If(MessageTerminator, ""))
                Await _Client.GetStream().WriteAsync(bytes, 0, bytes.Length, ct)
                RaiseEvent MessageSent(Me, New MessageEventArgs(message))
                Return True
            Catch ex As Exception
                RaiseEvent ConnectionException(Me, ex)
                Return False
            End Try
        End Function

        Public Function SendMessage(message As String, Optional waitForSend As Boolean = True) As Boolean
            Return SendMessageAsync(message, waitForSend).GetAwaiter().GetResult()
        End Function

        Public Sub StopConnection()
            Dim client = _Client
            _Client = Nothing
            Dim wasConnected = Status <> StatusEnum.Disconnected
            Status = StatusEnum.Disconnected
            Try
                client?.Close()
            Catch
            End Try
            If wasConnected Then RaiseEvent Disconnected(Me, EventArgs.Empty)
        End Sub

    End Class

    ''' <summary>Reads "[Section]" / "Key=Value" files.</summary>
    Public Class cINIFile

        Private ReadOnly _Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property FileName As String

        Public Sub New(fileName As String)
            Me.FileName = fileName
            Dim section = ""
            If Not IO.File.Exists(fileName) Then Exit Sub
            For Each rawLine In IO.File.ReadAllLines(fileName)
                Dim line = rawLine.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    Dim pos = line.IndexOf("="c)
                    _Values($"{section}|{line.Substring(0, pos).Trim()}") = line.Substring(pos + 1).Trim()
                End If
            Next
        End Sub

        Public Function ReadString(section As String, key As String, Optional defaultValue As String = "") As String
            Dim value As String = Nothing
            If _Values.TryGetValue($"{section}|{key}", value) Then Return value
            Return defaultValue
        End Function

    End Class

    ''' <summary>Settings passwords are stored through this; no cipher runs here, the text passes unchanged.</summary>
    Public NotInheritable Class CryptoAES
        Public Shared Function Encrypt(text As String, passPhrase As String, salt As String, iv As String) As String
            Return text
        End Function
        Public Shared Function Decrypt(text As String, passPhrase As String, salt As String, iv As String) As String
            Return text
        End Function
    End Class

    Partial Public Class Metrics

        Partial Public Class ObjectWatcher

            Public Class TimerElapsedEventArgs
                Inherits EventArgs
            End Class

            ''' <summary>Raised by the watcher's hourly timer; no timer runs in this stand-in.</summary>
            Public Event Timer(sender As ObjectWatcher, e As TimerElapsedEventArgs)

            Public Sub TrackEvent(eventName As String, properties As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
                Debug.WriteLine($"Event: {eventName}")
            End Sub

        End Class

    End Class

End Namespace

Namespace GaldeLio.Common6

    Partial Public Module ModGeneral

        ''' <summary>True for a loopback or private-network address (127.x, 10.x, 172.16-31.x, 192.168.x) or "localhost".</summary>
        Public Function IsLocalIpAddress(host As String) As Boolean
            If String.IsNullOrWhiteSpace(host) Then Return False
            If host.Equals("localhost", StringComparison.OrdinalIgnoreCase) Then Return True
            Dim address As Net.IPAddress = Nothing
            If Not Net.IPAddress.TryParse(host, address) Then Return False
            If Net.IPAddress.IsLoopback(address) Then Return True
            Dim b = address.GetAddressBytes()
            If b.Length <> 4 Then Return False
            Return b(0) = 10 OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse (b(0) = 192 AndAlso b(1) = 168)
        End Function

    End Module

    Partial Public Class AppLog
        ''' <summary>Log files in the folder given, as the shared log of a program sets them up.</summary>
        Public Sub SetupLogging(basePath As String)
            SetupLogging(basePath, "", FileFlags.LogFile Or FileFlags.ErrorFile, True)
        End Sub
    End Class

    Partial Public Class HttpController
        Private Shared _AnySslClient As Net.Http.HttpClient

        ''' <summary>A client that accepts any server certificate (outputs post to stations' own servers).</summary>
        Public Shared Function GetCustomAnySSLHttpClient() As Net.Http.HttpClient
            If _AnySslClient Is Nothing Then
                Dim handler As New Net.Http.HttpClientHandler With {.ServerCertificateCustomValidationCallback = Function(request, cert, chain, errors) True}
                _AnySslClient = New Net.Http.HttpClient(handler)
            End If
            Return _AnySslClient
        End Function
    End Class

End Namespace


Namespace GaldeLio.Common6

    Partial Public Class ObjectResult(Of T)

        ''' <summary>
        ''' A failed result from an error message and its exception (the Bluesky poster's error path).
        ''' The extra ParamArray keeps New(result As T, ex) the first choice when T is String.
        ''' </summary>
        Public Sub New(errorMessage As String, ex As Exception, ParamArray details As Object())
            SetError(errorMessage, ex)
        End Sub

    End Class

End Namespace
