' Stand-in for Microsoft.Owin.Hosting and its HttpListener server (no registry serves them here):
' WebApp.Start(Of TStartup)(url) runs TStartup.Configuration(app) and serves the URL with
' HttpListener, handing each request to the pipeline that Configuration built. A wildcard host
' (http://+:port/ or http://*:port/) is served on this machine's loopback names (localhost and
' 127.0.0.1), the form Mono's HttpListener takes without a URL reservation.
Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Routing
Imports Owin
Imports Owin.Builder

Namespace Microsoft.Owin.Hosting

    Public NotInheritable Class WebApp

        ''' <summary>The key under which app.Properties holds the Startup class's assembly.</summary>
        Public Const StartupAssemblyKey As String = "host.StartupAssembly"

        Private Sub New()
        End Sub

        ''' <summary>Runs TStartup.Configuration(app) and serves url. A listener that cannot start throws a TargetInvocationException whose InnerException is the listener's exception (an HttpListenerException when the address is refused), as the OWIN host does.</summary>
        Public Shared Function Start(Of TStartup)(url As String) As IDisposable
            Dim builder As New AppBuilder
            ' In this stub, host.Addresses holds the URL as a plain string; the Katana host keeps
            ' a list of address dictionaries (scheme, host, port, path) under this key.
            builder.Properties("host.Addresses") = url
            builder.Properties(StartupAssemblyKey) = GetType(TStartup).Assembly

            Dim startup As Object = Activator.CreateInstance(GetType(TStartup), nonPublic:=True)
            Dim configure As MethodInfo = GetType(TStartup).GetMethod("Configuration", BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, {GetType(IAppBuilder)}, Nothing)
            If configure Is Nothing Then
                Throw New EntryPointNotFoundException($"{GetType(TStartup).FullName} has no Configuration(IAppBuilder) method.")
            End If
            configure.Invoke(If(configure.IsStatic, Nothing, startup), {builder})

            Dim host As New ListenerHost(url, builder)
            Try
                host.Start()
            Catch ex As Exception
                host.Dispose()
                Throw New TargetInvocationException(ex)
            End Try
            Return host
        End Function

        ''' <summary>The request context that the host gives Web API: the URL's path is the virtual path root that routes are matched under, and error details follow the configuration's policy.</summary>
        Private NotInheritable Class ListenerRequestContext
            Inherits HttpRequestContext

            Public Sub New(request As HttpRequestMessage)
                Url = New UrlHelper(request)
            End Sub

            ''' <summary>
            ''' This stub drops any value assigned to IncludeErrorDetail and always recomputes it
            ''' from the policy. Web API's own HttpRequestContext keeps whatever is set.
            ''' </summary>
            Public Overrides Property IncludeErrorDetail As Boolean
                Get
                    Select Case If(Configuration?.IncludeErrorDetailPolicy, IncludeErrorDetailPolicy.Default)
                        Case IncludeErrorDetailPolicy.Always : Return True
                        Case IncludeErrorDetailPolicy.Never : Return False
                        Case Else : Return IsLocal
                    End Select
                End Get
                Set(value As Boolean)
                End Set
            End Property
        End Class

        ''' <summary>One served URL: an HttpListener whose requests go through the app's pipeline.</summary>
        Private NotInheritable Class ListenerHost
            Implements IDisposable

            Private ReadOnly _Listener As New HttpListener
            Private ReadOnly _Builder As AppBuilder
            Private ReadOnly _VirtualPathRoot As String
            Private ReadOnly _Stopping As New CancellationTokenSource
            Private _AcceptLoop As Task
            Private ReadOnly _Answers As New AnswersInFlight
            Private ReadOnly _Ending As New CancellationTokenSource
            Private _Share As SharedPort

            Public Sub New(url As String, builder As AppBuilder)
                _Builder = builder
                Dim prefix As String = If(url.EndsWith("/"), url, url & "/")
                Dim hostStart As Integer = prefix.IndexOf("://", StringComparison.Ordinal) + 3
                Dim pathStart As Integer = prefix.IndexOf("/"c, hostStart)
                Dim hostPort As String = prefix.Substring(hostStart, pathStart - hostStart)
                Dim path As String = prefix.Substring(pathStart)
                _VirtualPathRoot = If(path.Length > 1, path.TrimEnd("/"c), "/")

                Dim host As String = hostPort
                Dim port As String = ""
                Dim colon As Integer = hostPort.LastIndexOf(":"c)
                If colon >= 0 Then
                    host = hostPort.Substring(0, colon)
                    port = hostPort.Substring(colon)
                End If
                Dim scheme As String = prefix.Substring(0, hostStart)
                If host = "+" OrElse host = "*" Then
                    _Listener.Prefixes.Add($"{scheme}localhost{port}{path}")
                    _Listener.Prefixes.Add($"{scheme}127.0.0.1{port}{path}")
                Else
                    _Listener.Prefixes.Add(prefix)
                End If
            End Sub

            Public Sub Start()
                _Share = SharedPort.Start(_Listener, _VirtualPathRoot, _Answers)
                _AcceptLoop = Task.Run(AddressOf AcceptLoopAsync)
            End Sub

            Private Async Function AcceptLoopAsync() As Task
                While Not _Stopping.IsCancellationRequested
                    Dim context As HttpListenerContext
                    Try
                        context = Await _Listener.GetContextAsync().ConfigureAwait(False)
                    Catch ex As Exception
                        ' The listener was stopped (or failed); no more requests are taken.
                        Exit While
                    End Try
                    _Answers.Enter()
                    Dim handling As Task = Task.Run(Function() HandleAsync(context))
                End While
            End Function

            Private Async Function HandleAsync(context As HttpListenerContext) As Task
                Try
                    Using request As HttpRequestMessage = ToRequestMessage(context.Request)
                        Using response As HttpResponseMessage = Await _Builder.SendAsync(request, _Ending.Token).ConfigureAwait(False)
                            Await WriteResponseAsync(response, context.Response).ConfigureAwait(False)
                        End Using
                    End Using
                Catch ex As Exception
                    Try
                        context.Response.StatusCode = 500
                    Catch
                    End Try
                Finally
                    Try
                        context.Response.Close()
                    Catch
                    End Try
                    _Answers.Leave()
                End Try
            End Function

            Private Function ToRequestMessage(listenerRequest As HttpListenerRequest) As HttpRequestMessage
                Dim request As New HttpRequestMessage(New HttpMethod(listenerRequest.HttpMethod), listenerRequest.Url)
                If listenerRequest.HasEntityBody Then
                    request.Content = New StreamContent(listenerRequest.InputStream)
                End If
                For Each name As String In listenerRequest.Headers.AllKeys
                    Dim values() As String = listenerRequest.Headers.GetValues(name)
                    If Not request.Headers.TryAddWithoutValidation(name, values) AndAlso request.Content IsNot Nothing Then
                        request.Content.Headers.TryAddWithoutValidation(name, values)
                    End If
                Next

                request.SetRequestContext(New ListenerRequestContext(request) With {
                    .VirtualPathRoot = _VirtualPathRoot,
                    .IsLocal = listenerRequest.IsLocal
                })
                Return request
            End Function

            Private Shared Async Function WriteResponseAsync(response As HttpResponseMessage, listenerResponse As HttpListenerResponse) As Task
                listenerResponse.StatusCode = CInt(response.StatusCode)
                If Not String.IsNullOrEmpty(response.ReasonPhrase) Then listenerResponse.StatusDescription = response.ReasonPhrase
                For Each header In response.Headers
                    If header.Key.Equals("Transfer-Encoding", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Try
                        listenerResponse.Headers.Add(header.Key, String.Join(", ", header.Value))
                    Catch ex As ArgumentException
                        ' HttpListener sets this header itself.
                    End Try
                Next
                If response.Content Is Nothing Then
                    listenerResponse.ContentLength64 = 0
                    Return
                End If
                ' This stub reads every response body whole into memory and writes it with a fixed
                ' Content-Length, whereas the OWIN Web API host can stream a body to the client.
                Dim body() As Byte = Await response.Content.ReadAsByteArrayAsync().ConfigureAwait(False)
                For Each header In response.Content.Headers
                    If header.Key.Equals("Content-Length", StringComparison.OrdinalIgnoreCase) Then Continue For
                    If header.Key.Equals("Content-Type", StringComparison.OrdinalIgnoreCase) Then
                        listenerResponse.ContentType = String.Join(", ", header.Value)
                        Continue For
                    End If
                    Try
                        listenerResponse.Headers.Add(header.Key, String.Join(", ", header.Value))
                    Catch ex As ArgumentException
                    End Try
                Next
                listenerResponse.ContentLength64 = body.Length
                Await listenerResponse.OutputStream.WriteAsync(body, 0, body.Length).ConfigureAwait(False)
            End Function

            ''' <summary>Takes no more requests; the listener closes once the answers in flight are sent (a RequestShutdown disposes the host before its own answer is written). What is still waiting a second later (a long poll) is cancelled.</summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                _Stopping.Cancel()
                _Ending.CancelAfter(1000)
                _Answers.CloseWhenDone(
                    Sub()
                        Try
                            If _Listener.IsListening Then _Listener.Stop()
                            _Listener.Close()
                        Catch ex As ObjectDisposedException
                        End Try
                        _Builder.DisposePipeline()
                        _Share?.Leave(_VirtualPathRoot)
                    End Sub)
            End Sub
        End Class

    End Class

End Namespace
