' Stand-in for what Microsoft.Owin's HttpListener host gets from Windows' HTTP server (http.sys),
' which no registry serves: there, programs on one machine serve different paths of one port (the
' management service and the daemons it starts all serve port 9180), and a host that is stopped
' still sends the answers it is writing. Under Mono a port belongs to one process, so when another
' process that shares the port holds it, a host listens on a private loopback port instead and
' records its path there (a folder per port under the temporary folder); the process holding the
' port hands each request for a path it does not serve to the private port recorded for the
' longest path the request starts with. When that process stops serving, one of the others takes
' the port over. Plain http only.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks

Namespace Microsoft.Owin.Hosting

    ''' <summary>The answers a listener is writing; closing it waits for them (at most 5 s), and so does the process's exit, but not a new host of the same address in this process.</summary>
    Friend NotInheritable Class AnswersInFlight

        Private Shared ReadOnly _PendingCloses As New List(Of Task)
        Private Shared ReadOnly _ClosingByAddress As New Dictionary(Of String, AnswersInFlight)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The port and path the listener serves.</summary>
        Friend Property Address As String
        Private _Count As Integer
        Private _Close As Action
        Private ReadOnly _Closed As New TaskCompletionSource(Of Boolean)

        Shared Sub New()
            AddHandler AppDomain.CurrentDomain.ProcessExit,
                Sub()
                    Dim pending As Task()
                    SyncLock _PendingCloses
                        pending = _PendingCloses.ToArray()
                    End SyncLock
                    Try
                        Task.WaitAll(pending, 6000)
                    Catch ex As AggregateException
                    End Try
                End Sub
        End Sub

        Friend Sub Enter()
            Interlocked.Increment(_Count)
        End Sub

        Friend Sub Leave()
            If Interlocked.Decrement(_Count) = 0 Then RunClose()
        End Sub

        ''' <summary>Runs close once no answer is in flight (now, when none is), or after 5 s.</summary>
        Friend Function CloseWhenDone(close As Action) As Task
            SyncLock Me
                _Close = close
            End SyncLock
            SyncLock _PendingCloses
                _PendingCloses.Add(_Closed.Task)
                If Address IsNot Nothing Then _ClosingByAddress(Address) = Me
            End SyncLock
            If Volatile.Read(_Count) = 0 Then
                RunClose()
            Else
                Task.Delay(5000).ContinueWith(Sub(t) RunClose())
            End If
            Return _Closed.Task
        End Function

        Private Sub RunClose()
            Dim close As Action
            SyncLock Me
                close = _Close
                _Close = Nothing
            End SyncLock
            If close Is Nothing Then Return
            Try
                close()
            Catch ex As Exception
            Finally
                SyncLock _PendingCloses
                    Dim closing As AnswersInFlight = Nothing
                    If Address IsNot Nothing AndAlso _ClosingByAddress.TryGetValue(Address, closing) AndAlso closing Is Me Then _ClosingByAddress.Remove(Address)
                End SyncLock
                _Closed.TrySetResult(True)
            End Try
        End Sub

        ''' <summary>Closes now the listener of this process that is still sending answers on the address, so that a new host can serve it.</summary>
        Friend Shared Sub CloseNow(address As String)
            Dim closing As AnswersInFlight = Nothing
            SyncLock _PendingCloses
                _ClosingByAddress.TryGetValue(address, closing)
            End SyncLock
            closing?.RunClose()
        End Sub

    End Class

    ''' <summary>One public port as this process shares it with the other processes that serve paths of it.</summary>
    Friend NotInheritable Class SharedPort

        Private Shared ReadOnly _Ports As New Dictionary(Of Integer, SharedPort)
        Private Shared ReadOnly _CurrentProcessId As Integer = Process.GetCurrentProcess().Id
        Private Shared ReadOnly _Forwarder As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False, .UseProxy = False}) With {
            .Timeout = Timeout.InfiniteTimeSpan}

        Private ReadOnly _Port As Integer
        Private ReadOnly _RootPrefixes As New List(Of String)
        Private ReadOnly _Folder As String
        Private ReadOnly _Entries As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private _Front As HttpListener
        Private _FrontAnswers As AnswersInFlight
        Private _TakeOver As Timer

        Private Sub New(port As Integer, rootPrefixes As IEnumerable(Of String))
            _Port = port
            _RootPrefixes.AddRange(rootPrefixes)
            _Folder = Path.Combine(Path.GetTempPath(), "owin-shared-ports", port.ToString())
        End Sub

        ''' <summary>
        ''' Starts the listener on its prefixes. When the port is held by another process that shares it,
        ''' the listener serves its path on a private loopback port instead. A path that another live
        ''' host records on the port is refused, as http.sys refuses a prefix registered twice.
        ''' </summary>
        Friend Shared Function Start(listener As HttpListener, virtualPathRoot As String, answers As AnswersInFlight) As SharedPort
            Dim prefixes = listener.Prefixes.Select(Function(p) New Uri(p)).ToList()
            If prefixes.Count > 0 Then
                answers.Address = $"{prefixes(0).Port}{virtualPathRoot}"
                AnswersInFlight.CloseNow(answers.Address)
            End If
            If prefixes.Count = 0 OrElse prefixes.Any(Function(u) u.Scheme <> Uri.UriSchemeHttp) Then
                listener.Start()
                Return Nothing
            End If
            Dim path As String = If(virtualPathRoot.EndsWith("/"), virtualPathRoot, virtualPathRoot & "/")
            Dim share As SharedPort
            SyncLock _Ports
                If Not _Ports.TryGetValue(prefixes(0).Port, share) Then
                    share = New SharedPort(prefixes(0).Port, prefixes.Select(Function(u) $"http://{u.Authority}/").Distinct())
                    _Ports(share._Port) = share
                End If
            End SyncLock
            SyncLock share
                If share.FindEntries().Any(Function(e) String.Equals(e.Path, path, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New HttpListenerException(183, $"The prefix {path} on port {share._Port} is already registered.")
                End If
                Try
                    listener.Start()
                    share.Record(path, 0)
                    share.TryStartFront()
                Catch ex As SocketException When ex.SocketErrorCode = SocketError.AddressAlreadyInUse AndAlso share.FindEntries().Any(Function(e) e.ProcessId <> _CurrentProcessId)
                    Dim probe As New TcpListener(IPAddress.Loopback, 0)
                    probe.Start()
                    Dim privatePort As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
                    probe.Stop()
                    listener.Prefixes.Clear()
                    listener.Prefixes.Add($"http://127.0.0.1:{privatePort}{path}")
                    listener.Start()
                    share.Record(path, privatePort)
                    If share._TakeOver Is Nothing Then share._TakeOver = New Timer(Sub(state) share.TryStartFront(), Nothing, 200, 200)
                End Try
            End SyncLock
            Return share
        End Function

        ''' <summary>Removes the path (its listener is closed). The last path of this process closes its front once the answers it is passing on are sent, and waits for another process to take the port over.</summary>
        Friend Sub Leave(virtualPathRoot As String)
            Dim path As String = If(virtualPathRoot.EndsWith("/"), virtualPathRoot, virtualPathRoot & "/")
            Dim frontClosed As Task = Nothing
            SyncLock Me
                Dim entryFile As String = Nothing
                If _Entries.TryGetValue(path, entryFile) Then
                    _Entries.Remove(path)
                    Try
                        File.Delete(entryFile)
                    Catch ex As IOException
                    End Try
                End If
                If _Entries.Count > 0 Then Return
                SyncLock _Ports
                    _Ports.Remove(_Port)
                End SyncLock
                _TakeOver?.Dispose()
                _TakeOver = Nothing
                If _Front IsNot Nothing Then
                    Dim front = _Front
                    _Front = Nothing
                    frontClosed = _FrontAnswers.CloseWhenDone(Sub() front.Close())
                End If
            End SyncLock
            If frontClosed Is Nothing OrElse Not FindEntries().Any() Then Return
            frontClosed.Wait(6000)
            Dim deadline = Date.UtcNow.AddSeconds(5)
            While Date.UtcNow < deadline
                Try
                    Using client As New TcpClient
                        client.Connect(IPAddress.Loopback, _Port)
                        Return
                    End Using
                Catch ex As SocketException
                    Thread.Sleep(100)
                End Try
            End While
        End Sub

        Private Sub Record(path As String, privatePort As Integer)
            Directory.CreateDirectory(_Folder)
            Dim entryFile As String = IO.Path.Combine(_Folder, $"{_CurrentProcessId}-{Guid.NewGuid():N}.entry")
            File.WriteAllText(entryFile, path & vbLf & privatePort.ToString())
            _Entries(path) = entryFile
        End Sub

        Private Structure Entry
            Public ProcessId As Integer
            Public Path As String
            Public PrivatePort As Integer
        End Structure

        ''' <summary>The paths recorded on this port by live processes; those of ended processes are removed.</summary>
        Private Function FindEntries() As List(Of Entry)
            Dim result As New List(Of Entry)
            If Not Directory.Exists(_Folder) Then Return result
            For Each entryFile As String In Directory.GetFiles(_Folder, "*.entry")
                Try
                    Dim processId As Integer = Integer.Parse(IO.Path.GetFileName(entryFile).Split("-"c)(0))
                    If Not IsAlive(processId) Then
                        File.Delete(entryFile)
                        Continue For
                    End If
                    Dim lines() As String = File.ReadAllText(entryFile).Split(ChrW(10))
                    result.Add(New Entry With {.ProcessId = processId, .Path = lines(0), .PrivatePort = Integer.Parse(lines(1))})
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is IndexOutOfRangeException
                    ' Being written or removed just now: not a path to hand on to.
                End Try
            Next
            Return result
        End Function

        Private Shared Function IsAlive(processId As Integer) As Boolean
            If processId = _CurrentProcessId Then Return True
            Try
                Using other = Process.GetProcessById(processId)
                    Return Not other.HasExited
                End Using
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                Return False
            End Try
        End Function

        ''' <summary>Listens on the port's root, where the requests for the paths this process does not serve arrive, once the port is free.</summary>
        Private Sub TryStartFront()
            SyncLock Me
                If _Front IsNot Nothing OrElse _Entries.Count = 0 Then Return
                Dim front As New HttpListener
                For Each prefix In _RootPrefixes
                    front.Prefixes.Add(prefix)
                Next
                Try
                    front.Start()
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is HttpListenerException
                    front.Close()
                    Return
                End Try
                _Front = front
                _FrontAnswers = New AnswersInFlight
                _TakeOver?.Dispose()
                _TakeOver = Nothing
                Dim answers = _FrontAnswers
                Task.Run(Function() ServeFrontAsync(front, answers))
            End SyncLock
        End Sub

        Private Async Function ServeFrontAsync(front As HttpListener, answers As AnswersInFlight) As Task
            Do
                Dim context As HttpListenerContext
                Try
                    context = Await front.GetContextAsync().ConfigureAwait(False)
                Catch ex As Exception
                    Exit Do
                End Try
                answers.Enter()
                Dim passing As Task = Task.Run(Function() PassOnAsync(context, answers))
            Loop
        End Function

        ''' <summary>Hands the request to the private port recorded for the longest path it starts with, and sends back its answer; 404 when no path fits.</summary>
        Private Async Function PassOnAsync(context As HttpListenerContext, answers As AnswersInFlight) As Task
            Try
                Dim requestPath As String = context.Request.Url.AbsolutePath
                If Not requestPath.EndsWith("/") Then requestPath &= "/"
                Dim target = FindEntries().Where(Function(e) e.PrivatePort <> 0 AndAlso requestPath.StartsWith(e.Path, StringComparison.OrdinalIgnoreCase)).
                    OrderByDescending(Function(e) e.Path.Length).FirstOrDefault()
                If target.PrivatePort = 0 Then
                    context.Response.StatusCode = 404
                    Return
                End If
                Using request As New HttpRequestMessage(New HttpMethod(context.Request.HttpMethod), $"http://127.0.0.1:{target.PrivatePort}{context.Request.RawUrl}")
                    If context.Request.HasEntityBody Then request.Content = New StreamContent(context.Request.InputStream)
                    For Each name As String In context.Request.Headers.AllKeys
                        If {"Host", "Connection", "Keep-Alive", "Transfer-Encoding", "Content-Length", "Expect"}.Contains(name, StringComparer.OrdinalIgnoreCase) Then Continue For
                        Dim values() As String = context.Request.Headers.GetValues(name)
                        If Not request.Headers.TryAddWithoutValidation(name, values) AndAlso request.Content IsNot Nothing Then
                            request.Content.Headers.TryAddWithoutValidation(name, values)
                        End If
                    Next
                    Using response = Await _Forwarder.SendAsync(request, HttpCompletionOption.ResponseHeadersRead).ConfigureAwait(False)
                        context.Response.StatusCode = CInt(response.StatusCode)
                        Dim body() As Byte = If(response.Content Is Nothing, New Byte() {}, Await response.Content.ReadAsByteArrayAsync().ConfigureAwait(False))
                        For Each header In response.Headers.Concat(If(response.Content?.Headers, Enumerable.Empty(Of KeyValuePair(Of String, IEnumerable(Of String)))()))
                            If {"Transfer-Encoding", "Content-Length", "Connection", "Keep-Alive"}.Contains(header.Key, StringComparer.OrdinalIgnoreCase) Then Continue For
                            If header.Key.Equals("Content-Type", StringComparison.OrdinalIgnoreCase) Then
                                context.Response.ContentType = String.Join(", ", header.Value)
                                Continue For
                            End If
                            Try
                                context.Response.Headers.Add(header.Key, String.Join(", ", header.Value))
                            Catch ex As ArgumentException
                                ' HttpListener sets this header itself.
                            End Try
                        Next
                        context.Response.ContentLength64 = body.Length
                        Await context.Response.OutputStream.WriteAsync(body, 0, body.Length).ConfigureAwait(False)
                    End Using
                End Using
            Catch ex As Exception
                Try
                    context.Response.StatusCode = 502
                Catch
                End Try
            Finally
                Try
                    context.Response.Close()
                Catch
                End Try
                answers.Leave()
            End Try
        End Function

    End Class

End Namespace
