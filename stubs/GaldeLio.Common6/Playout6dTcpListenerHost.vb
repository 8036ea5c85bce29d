' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the TCP text
' listener that part 001's command processor can run (its settings always leave it off). It does
' its plain work for real: it listens on the port, reads lines from each client, raises them as
' messages and writes replies back.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace GaldeLio.Common6

    Public Class TCPListenerHost

        Public Enum StatusEnum
            Idle = 0
            Listening = 1
        End Enum

        Public Class ClientConnectedEventArgs
            Inherits EventArgs
            Public Property Client As TcpClient
        End Class

        Public Class MessagesReceivedEventArgs
            Inherits EventArgs
            Public Property Client As TcpClient
            Public Property Messages As New List(Of String)
        End Class

        Public Event ClientConnected(sender As TCPListenerHost, e As ClientConnectedEventArgs)
        Public Event ClientDisconnected(sender As TCPListenerHost, e As ClientConnectedEventArgs)
        Public Event MessagesReceived(sender As TCPListenerHost, e As MessagesReceivedEventArgs)

        Private _Listener As TcpListener
        Private _Cts As CancellationTokenSource

        Public ReadOnly Property Port As Integer
        Public Property ConnectionTimeout As TimeSpan = Timeout.InfiniteTimeSpan
        Public Property WelcomeMessage As String = ""
        Public ReadOnly Property Status As StatusEnum

        Public Sub New(port As Integer)
            _Port = port
        End Sub

        Public Sub Startup()
            Shutdown()
            _Cts = New CancellationTokenSource
            _Listener = New TcpListener(IPAddress.Any, Port)
            _Listener.Start()
            _Status = StatusEnum.Listening
            AcceptClientsAsync(_Listener, _Cts.Token)
        End Sub

        Public Sub Shutdown()
            _Cts?.Cancel()
            Try
                _Listener?.Stop()
            Catch ex As SocketException
            End Try
            _Listener = Nothing
            _Status = StatusEnum.Idle
        End Sub

        Public Async Function SendMessageAsync(stream As NetworkStream, message As String) As Task
            Dim bytes = Encoding.ASCII.GetBytes(If(message, "") & vbCrLf)
            Await stream.WriteAsync(bytes, 0, bytes.Length)
        End Function

        Private Async Sub AcceptClientsAsync(listener As TcpListener, ct As CancellationToken)
            While Not ct.IsCancellationRequested
                Dim client As TcpClient
                Try
                    client = Await listener.AcceptTcpClientAsync()
                Catch ex As Exception
                    Exit While
                End Try
                ServeClientAsync(client, ct)
            End While
        End Sub

        Private Async Sub ServeClientAsync(client As TcpClient, ct As CancellationToken)
            RaiseEvent ClientConnected(Me, New ClientConnectedEventArgs With {.Client = client})
            Try
                Dim stream = client.GetStream()
                If WelcomeMessage > "" Then Await SendMessageAsync(stream, WelcomeMessage)
                Using reader As New IO.StreamReader(stream, Encoding.ASCII, False, 1024, True)
                    While Not ct.IsCancellationRequested
                        Dim line = Await reader.ReadLineAsync()
                        If line Is Nothing Then Exit While
                        If line.Trim = "" Then Continue While
                        RaiseEvent MessagesReceived(Me, New MessagesReceivedEventArgs With {.Client = client, .Messages = New List(Of String) From {line}})
                    End While
                End Using
            Catch ex As Exception
            Finally
                RaiseEvent ClientDisconnected(Me, New ClientConnectedEventArgs With {.Client = client})
                client.Close()
            End Try
        End Sub

    End Class

End Namespace
