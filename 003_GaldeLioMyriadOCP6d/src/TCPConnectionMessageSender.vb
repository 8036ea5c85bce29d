' Sends one message over a TCPConnection and blocks until it is done. SendMessage checks the
' address and port, stores the message, starts an asynchronous connection, then waits on a
' ManualResetEventSlim until an event handler signals it or the timeout passes. The Connected
' handler sends the stored message. The MessageSent, Disconnected and ConnectionException handlers
' set the signal. Only MessageSent, or an empty message, sets the result to True. After the wait
' the connection is stopped and the result is returned. Shutdown drops the connection and releases
' any caller still waiting.
Option Strict On
Option Explicit On

Imports System.Threading.Tasks

Public Class TCPConnectionMessageSender
    Private WithEvents _TcpConnection As TCPConnection
    Public ReadOnly Property TcpConnection As TCPConnection
        Get
            Return _TcpConnection
        End Get
    End Property
    Private _Message As String
    Private _SilentMode As Boolean
    ''' <summary>
    ''' Starts unsignalled and is reset for each send, so a Set from an earlier send cannot release
    ''' the next wait.
    ''' </summary>
    Private ReadOnly _SendMessageCompleted As New System.Threading.ManualResetEventSlim(False)
    Private _SendResult As Boolean
    Private Sub _TcpConnection_ConnectionException(sender As TCPConnection, exception As Exception) Handles _TcpConnection.ConnectionException
        _SendMessageCompleted.Set()
    End Sub
    Private Sub _TcpConnection_Disconnected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Disconnected
        _SendMessageCompleted.Set()
    End Sub
    Private Sub _TcpConnection_MessageSent(sender As Object, e As TCPConnection.MessageEventArgs) Handles _TcpConnection.MessageSent
        Me._SendResult = True
        _SendMessageCompleted.Set()
    End Sub
    ''' <summary>
    ''' Private so that no instance can exist without a TCPConnection.
    ''' </summary>
    Private Sub New()
        ' avoid this
    End Sub
    ''' <summary>
    ''' Passing True makes any call to this overload a compile error.
    ''' </summary>
    <Obsolete("Use LogAllMessagesToDebugFile overload instead", True)>
    Public Sub New(debugMode As DebugMode)
        _TcpConnection = New TCPConnection(debugMode)
    End Sub
    Public Sub New(logAllMessagesToDebugFile As Boolean)
        _TcpConnection = New TCPConnection(logAllMessagesToDebugFile)
    End Sub
    Public Function SendMessage(ipAddress As String, ipPort As Integer, message As String, timeout As TimeSpan, silentMode As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(ipAddress) Then
            Return False
        End If
        If Not IsInRange(ipPort, 1, 65535) Then
            Return False
        End If
        _Message = message
        _SilentMode = silentMode
        ' Starts as False, so a timeout with no signal returns False.
        _SendResult = False
        'Start a new connection
        _SendMessageCompleted.Reset()
        _TcpConnection.StartConnectionAsync(ipAddress, ipPort, silentMode)
        _SendMessageCompleted.Wait(timeout)
        ' A local copy, because Shutdown can set the field to Nothing between the check and the
        ' call.
        Dim connection As TCPConnection = _TcpConnection
        If connection IsNot Nothing Then
            connection.StopConnection()
        End If
        Return Me._SendResult
    End Function
    Public Sub Shutdown()
        If _TcpConnection IsNot Nothing Then
            _TcpConnection.StopConnection()
            _TcpConnection = Nothing
        End If
        _SendMessageCompleted.Set()
    End Sub
    Private Async Sub _TcpConnection_Connected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Connected
        Await Task.Delay(10)
        Try
            ' VB compares Nothing as empty, so Nothing or "" counts as nothing to send and
            ' succeeds.
            If _Message > "" Then
                ' A True result leaves _SendResult alone here; for a non-empty message, only the
                ' MessageSent handler sets it True.
                If Await sender.SendMessageAsync(Me._Message, _SilentMode, Nothing) = False Then
                    _SendResult = False
                End If
            Else
                _SendResult = True
            End If
        Catch ex As Exception
            ' just swallow the error.....
            _SendResult = False
        Finally
            ' Always signals, so SendMessage is released even when the send throws.
            _SendMessageCompleted.Set()
        End Try
    End Sub

End Class
