' Stand-in for the SignalR 2 server (Microsoft.AspNet.SignalR.Core), which no registry serves here:
' the server that MapSignalR puts on the OWIN replacement's listener. It speaks the SignalR 2
' protocol as the .NET client (Microsoft.AspNet.SignalR.Client) speaks it over the long-polling
' transport: negotiate (offering no WebSockets), connect, start, send, poll, reconnect, abort and
' ping. Each hub call makes a new hub of the loaded assemblies' hubs for the caller; what hubs send
' to clients waits in each connection's queue until the connection's next poll.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Threading
Imports System.Web.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Microsoft.AspNet.SignalR

    ''' <summary>One client connection: the hubs it joined, its request, and the messages waiting for its next poll.</summary>
    Friend Class ClientConnection

        Public ReadOnly Property Id As String
        Public ReadOnly Property HubNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property Request As New ServerRequest
        Public Property LastSeenUtc As Date = Date.UtcNow
        Public PollsWaiting As Integer

        Private ReadOnly _Lock As New Object
        Private ReadOnly _Messages As New List(Of KeyValuePair(Of Long, JToken))
        Private _LastMessageId As Long
        Private _Arrived As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Private _Closed As Boolean

        ''' <summary>A connection whose messages are numbered after lastMessageId (a connection made again on reconnecting keeps the client's cursor).</summary>
        Public Sub New(id As String, Optional lastMessageId As Long = 0)
            Me.Id = id
            _LastMessageId = lastMessageId
        End Sub

        Public ReadOnly Property Cursor As String
            Get
                SyncLock _Lock
                    Return _LastMessageId.ToString(Globalization.CultureInfo.InvariantCulture)
                End SyncLock
            End Get
        End Property

        Public Sub Enqueue(message As JToken)
            Dim arrived As TaskCompletionSource(Of Boolean)
            SyncLock _Lock
                If _Closed Then Return
                _LastMessageId += 1
                _Messages.Add(New KeyValuePair(Of Long, JToken)(_LastMessageId, message))
                arrived = _Arrived
                _Arrived = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            End SyncLock
            arrived.TrySetResult(True)
        End Sub

        ''' <summary>Ends a poll that waits: the connection is gone.</summary>
        Public Sub Close()
            Dim arrived As TaskCompletionSource(Of Boolean)
            SyncLock _Lock
                _Closed = True
                arrived = _Arrived
            End SyncLock
            arrived.TrySetResult(True)
        End Sub

        ''' <summary>The messages after the one the client last received (their id is its cursor), waiting for one until the timeout.</summary>
        Public Async Function TakeAsync(afterId As Long, timeout As TimeSpan, cancellationToken As CancellationToken) As Task(Of Tuple(Of String, List(Of JToken)))
            Dim deadline As Date = Date.UtcNow + timeout
            Do
                Dim waitFor As Task
                SyncLock _Lock
                    _Messages.RemoveAll(Function(m) m.Key <= afterId)
                    Dim remaining As TimeSpan = deadline - Date.UtcNow
                    If _Messages.Count > 0 OrElse _Closed OrElse remaining <= TimeSpan.Zero OrElse cancellationToken.IsCancellationRequested Then
                        Return Tuple.Create(_LastMessageId.ToString(Globalization.CultureInfo.InvariantCulture), _Messages.Select(Function(m) m.Value).ToList())
                    End If
                    waitFor = Task.WhenAny(_Arrived.Task, Task.Delay(remaining, cancellationToken))
                End SyncLock
                Await waitFor.ConfigureAwait(False)
            Loop
        End Function

    End Class

    ''' <summary>The connections, groups and hubs served in this process, and what a hub call does.</summary>
    Friend NotInheritable Class HubServer

        Public Shared ReadOnly Connections As New ConcurrentDictionary(Of String, ClientConnection)
        ''' <summary>Group members by hub and group name.</summary>
        Public Shared ReadOnly Groups As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, Boolean))
        ''' <summary>Each connection's caller state.</summary>
        Public Shared ReadOnly CallerStates As New ConcurrentDictionary(Of String, CallerState)
        ''' <summary>The configuration MapSignalR was last given.</summary>
        Public Shared Property Configuration As New HubConfiguration

        Private Shared ReadOnly _HubTypes As New ConcurrentDictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly _WatchdogLock As New Object
        Private Shared _Watchdog As Timer

        Private Sub New()
        End Sub

        Public Shared Function GroupKey(hubName As String, groupName As String) As String
            Return hubName?.ToLowerInvariant() & "." & groupName
        End Function

        Public Shared Function HubNameOf(hubType As Type) As String
            Dim named = hubType.GetCustomAttributes(GetType(Hubs.HubNameAttribute), True).OfType(Of Hubs.HubNameAttribute).FirstOrDefault()
            Return If(named?.HubName, hubType.Name)
        End Function

        ''' <summary>The hub of that name (class name or HubName) among the loaded assemblies that use this library.</summary>
        Public Shared Function FindHubType(hubName As String) As Type
            Dim found As Type = Nothing
            If hubName Is Nothing Then Return Nothing
            If _HubTypes.TryGetValue(hubName, found) Then Return found
            Dim thisName As String = GetType(Hub).Assembly.GetName().Name
            For Each candidate As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim types As Type()
                Try
                    If candidate.IsDynamic OrElse Not candidate.GetReferencedAssemblies().Any(Function(r) r.Name = thisName) Then Continue For
                    types = candidate.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types
                Catch ex As Exception
                    Continue For
                End Try
                For Each t As Type In types
                    Try
                        If t IsNot Nothing AndAlso t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(Hub).IsAssignableFrom(t) Then _HubTypes.TryAdd(HubNameOf(t), t)
                    Catch ex As Exception
                        ' A type that cannot load is no hub here.
                    End Try
                Next
            Next
            _HubTypes.TryGetValue(hubName, found)
            Return found
        End Function

        Public Shared Function ConnectionsOf(hubName As String) As IEnumerable(Of String)
            Return Connections.Values.Where(Function(c) c.HubNames.Contains(hubName)).Select(Function(c) c.Id).ToList()
        End Function

        Public Shared Function MembersOf(hubName As String, groupName As String) As IEnumerable(Of String)
            Dim group As ConcurrentDictionary(Of String, Boolean) = Nothing
            If Groups.TryGetValue(GroupKey(hubName, groupName), group) Then Return group.Keys.ToList()
            Return New List(Of String)
        End Function

        ''' <summary>The JSON serializer the program registered with the dependency resolver.</summary>
        Public Shared Function Serializer() As JsonSerializer
            Return If(TryCast(If(Configuration?.Resolver, GlobalHost.DependencyResolver).GetService(GetType(JsonSerializer)), JsonSerializer), JsonSerializer.CreateDefault())
        End Function

        Private Shared Function ToToken(value As Object, serializer As JsonSerializer) As JToken
            Return If(value Is Nothing, JValue.CreateNull(), JToken.FromObject(value, serializer))
        End Function

        ''' <summary>Queues a client method call for each target connection.</summary>
        Public Shared Sub SendToClients(hubName As String, targets As IEnumerable(Of String), method As String, args As Object())
            Dim json As JsonSerializer = Serializer()
            Dim message As New JObject
            message("H") = hubName
            message("M") = method
            message("A") = New JArray(If(args, {}).Select(Function(a) ToToken(a, json)))
            For Each id As String In targets.Distinct()
                Dim connection As ClientConnection = Nothing
                If id IsNot Nothing AndAlso Connections.TryGetValue(id, connection) Then connection.Enqueue(message)
            Next
        End Sub

        Private Shared Function CreateHub(hubType As Type, connection As ClientConnection) As Hub
            Dim hub = DirectCast(Activator.CreateInstance(hubType), Hub)
            hub.Context = New Hubs.HubCallerContext(connection.Id, connection.Request)
            Return hub
        End Function

        Public Shared Async Function ConnectAsync(connection As ClientConnection, reconnected As Boolean) As Task
            Connections(connection.Id) = connection
            StartWatchdog()
            For Each hubName As String In connection.HubNames.ToList()
                Using hub = CreateHub(FindHubType(hubName), connection)
                    Await If(reconnected, hub.OnReconnected(), hub.OnConnected()).ConfigureAwait(False)
                End Using
            Next
        End Function

        Public Shared Async Function DisconnectAsync(connectionId As String, stopCalled As Boolean) As Task
            Dim connection As ClientConnection = Nothing
            If connectionId Is Nothing OrElse Not Connections.TryRemove(connectionId, connection) Then Return
            connection.Close()
            For Each hubName As String In connection.HubNames.ToList()
                Try
                    Using hub = CreateHub(FindHubType(hubName), connection)
                        Await hub.OnDisconnected(stopCalled).ConfigureAwait(False)
                    End Using
                Catch ex As Exception
                    ' A hub that fails on disconnecting leaves the connection gone all the same.
                End Try
            Next
            Dim removed As Boolean
            Dim state As CallerState = Nothing
            CallerStates.TryRemove(connectionId, state)
            For Each group In Groups.Values
                group.TryRemove(connectionId, removed)
            Next
        End Function

        ''' <summary>Connections that have not polled for the disconnect timeout are gone (OnDisconnected runs with stopCalled False).</summary>
        Private Shared Sub StartWatchdog()
            SyncLock _WatchdogLock
                If _Watchdog Is Nothing Then
                    _Watchdog = New Timer(Sub(state)
                                              Dim limit As Date = Date.UtcNow - GlobalHost.Configuration.DisconnectTimeout
                                              For Each connection In Connections.Values.Where(Function(c) c.PollsWaiting = 0 AndAlso c.LastSeenUtc < limit).ToList()
                                                  Dim dropping As Task = DisconnectAsync(connection.Id, False)
                                              Next
                                          End Sub, Nothing, 5000, 5000)
                End If
            End SyncLock
        End Sub

        Private Shared Function FindMethod(hubType As Type, methodName As String, argumentCount As Integer) As MethodInfo
            Return hubType.GetMethods(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(
                Function(m)
                    Dim declaringType As Type = m.GetBaseDefinition().DeclaringType
                    Return String.Equals(m.Name, methodName, StringComparison.OrdinalIgnoreCase) AndAlso Not m.IsSpecialName AndAlso
                        m.GetParameters().Length = argumentCount AndAlso GetType(Hub).IsAssignableFrom(declaringType) AndAlso
                        declaringType IsNot GetType(Hub) AndAlso Not (declaringType.IsGenericType AndAlso declaringType.GetGenericTypeDefinition() Is GetType(Hub(Of )))
                End Function)
        End Function

        ''' <summary>Runs a hub method call ({"H","M","A","I","S"}) on a new hub for the caller; answers {"I","R"} or {"I","E"}, with "S" when the caller's state changed.</summary>
        Public Shared Async Function InvokeAsync(connection As ClientConnection, invocation As JObject) As Task(Of JObject)
            Dim hubName As String = invocation.Value(Of String)("H")
            Dim methodName As String = invocation.Value(Of String)("M")
            Dim args As JArray = If(TryCast(invocation("A"), JArray), New JArray)
            Dim response As New JObject
            response("I") = invocation.Value(Of String)("I")

            Dim hubType As Type = FindHubType(hubName)
            If hubType Is Nothing Then
                response("E") = $"'{hubName}' Hub could not be resolved."
                Return response
            End If
            Dim method As MethodInfo = FindMethod(hubType, methodName, args.Count)
            If method Is Nothing Then
                response("E") = $"'{methodName}' method with {args.Count} argument(s) could not be resolved on hub '{hubName}'."
                Return response
            End If

            Dim json As JsonSerializer = Serializer()
            ' SignalR builds the caller's state for each call from that call's "S" only and keeps
            ' nothing between calls. Here the state is kept per connection in CallerStates, and
            ' each call's "S" is merged into what earlier calls left.
            Dim state As CallerState = CallerStates.GetOrAdd(connection.Id, Function(id) New CallerState)
            state.Changed = False
            Dim givenState = TryCast(invocation("S"), JObject)
            If givenState IsNot Nothing Then
                For Each item As JProperty In givenState.Properties()
                    state.Values(item.Name) = If(TypeOf item.Value Is JValue, DirectCast(item.Value, JValue).Value, item.Value)
                Next
            End If
            Try
                Dim parameters = method.GetParameters()
                Dim values(parameters.Length - 1) As Object
                For i As Integer = 0 To parameters.Length - 1
                    values(i) = args(i).ToObject(parameters(i).ParameterType, json)
                Next
                Using hub = CreateHub(hubType, connection)
                    Dim result As Object = method.Invoke(hub, values)
                    Dim hasResult As Boolean = method.ReturnType IsNot GetType(Void)
                    If TypeOf result Is Task Then
                        Await DirectCast(result, Task).ConfigureAwait(False)
                        hasResult = method.ReturnType.IsGenericType
                        result = If(hasResult, method.ReturnType.GetProperty("Result").GetValue(result), Nothing)
                    End If
                    If hasResult Then response("R") = ToToken(result, json)
                End Using
                If state.Changed Then response("S") = JObject.FromObject(state.Values, json)
            Catch ex As Exception
                Dim cause As Exception = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                response("E") = If(Configuration.EnableDetailedErrors, cause.Message, $"There was an error invoking Hub method '{hubName}.{methodName}'.")
            End Try
            Return response
        End Function

    End Class

    ''' <summary>The SignalR endpoint in the OWIN pipeline: it answers the protocol's requests under its path and leaves the rest (404) to the pieces after it.</summary>
    Friend Class HubRequestHandler
        Inherits HttpMessageHandler

        Private ReadOnly _Path As String

        Public Sub New(path As String)
            _Path = If(path, "").TrimEnd("/"c)
        End Sub

        Private Shared Function JsonAnswer(value As JToken) As HttpResponseMessage
            Return New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent(value.ToString(Formatting.None), Text.Encoding.UTF8, "application/json")}
        End Function

        Private Shared Function Refused(message As String) As HttpResponseMessage
            Return New HttpResponseMessage(HttpStatusCode.BadRequest) With {.Content = New StringContent(message)}
        End Function

        Protected Overrides Async Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            Dim root As String = If(request.GetRequestContext()?.VirtualPathRoot, "/").TrimEnd("/"c)
            Dim path As String = request.RequestUri.AbsolutePath
            If root <> "" AndAlso path.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then path = path.Substring(root.Length)
            If _Path <> "" AndAlso Not path.StartsWith(_Path & "/", StringComparison.OrdinalIgnoreCase) Then Return New HttpResponseMessage(HttpStatusCode.NotFound)
            Dim baseUrl As String = root & path.Substring(0, path.LastIndexOf("/"c))
            Dim verb As String = path.Substring(path.LastIndexOf("/"c) + 1).ToLowerInvariant()
            Dim query = request.GetQueryNameValuePairs().GroupBy(Function(p) p.Key, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First().Value, StringComparer.OrdinalIgnoreCase)
            Dim connectionToken As String = If(query.ContainsKey("connectionToken"), query("connectionToken"), Nothing)
            Dim connection As ClientConnection = Nothing
            If connectionToken IsNot Nothing Then HubServer.Connections.TryGetValue(connectionToken, connection)

            Select Case verb
                Case "negotiate"
                    If Not query.ContainsKey("clientProtocol") Then Return New HttpResponseMessage(HttpStatusCode.NotFound)
                    ' SignalR protects its connection token and lets the client see only the
                    ' protected form. Here the token is the connection id itself, unprotected, and
                    ' later requests look connections up by it directly.
                    Dim id As String = Guid.NewGuid().ToString()
                    Dim configuration = GlobalHost.Configuration
                    ' SignalR's negotiate answer offers WebSockets and gives a keep-alive timeout
                    ' taken from its configuration. This one offers no WebSockets and no
                    ' keep-alive, so a client falls back to long polling.
                    Return JsonAnswer(New JObject From {
                        {"Url", baseUrl}, {"ConnectionToken", id}, {"ConnectionId", id},
                        {"KeepAliveTimeout", JValue.CreateNull()},
                        {"DisconnectTimeout", configuration.DisconnectTimeout.TotalSeconds},
                        {"ConnectionTimeout", configuration.ConnectionTimeout.TotalSeconds},
                        {"TryWebSockets", False}, {"ProtocolVersion", query("clientProtocol")},
                        {"TransportConnectTimeout", 5.0}, {"LongPollDelay", 0.0}})
                Case "ping"
                    Return JsonAnswer(New JObject From {{"Response", "pong"}})
                Case "connect", "reconnect", "start", "poll", "send", "abort"
                    If Not query.ContainsKey("transport") Then Return New HttpResponseMessage(HttpStatusCode.NotFound)
                    ' SignalR also serves the webSockets, serverSentEvents and foreverFrame
                    ' transports. Here every other transport name is refused with 400.
                    If query("transport") <> "longPolling" Then Return Refused("This server offers the longPolling transport only.")
                    If connectionToken Is Nothing Then Return Refused("The connection token is missing.")
            End Select

            Select Case verb
                Case "connect", "reconnect"
                    If connection Is Nothing OrElse verb = "connect" Then
                        Dim cursor As Long
                        If query.ContainsKey("messageId") Then Long.TryParse(query("messageId"), cursor)
                        Dim joining As New ClientConnection(connectionToken, cursor) With {.Request = New ServerRequest With {.Url = request.RequestUri}}
                        For Each header In request.Headers
                            joining.Request.Headers.Values.Add(header.Key, String.Join(",", header.Value))
                        Next
                        For Each item In query
                            joining.Request.QueryString.Values.Add(item.Key, item.Value)
                        Next
                        Dim hubs = If(query.ContainsKey("connectionData"), JArray.Parse(query("connectionData")), New JArray)
                        For Each hub As JObject In hubs.OfType(Of JObject)()
                            Dim hubName As String = If(hub.GetValue("Name", StringComparison.OrdinalIgnoreCase)?.ToString(), "")
                            Dim hubType = HubServer.FindHubType(hubName)
                            If hubType Is Nothing Then Return Refused($"'{hubName}' Hub could not be resolved.")
                            joining.HubNames.Add(HubServer.HubNameOf(hubType))
                        Next
                        Await HubServer.ConnectAsync(joining, verb = "reconnect").ConfigureAwait(False)
                        If verb = "connect" Then Return JsonAnswer(New JObject From {{"C", joining.Cursor}, {"S", 1}, {"M", New JArray}})
                        connection = joining
                    End If
                    Return Await PollAsync(connection, query, cancellationToken).ConfigureAwait(False)
                Case "start"
                    Return JsonAnswer(New JObject From {{"Response", "started"}})
                Case "poll"
                    ' A connection that is gone (aborted, or silent past the disconnect timeout) is told to disconnect.
                    If connection Is Nothing Then Return JsonAnswer(New JObject From {{"C", "0"}, {"D", 1}, {"M", New JArray}})
                    Return Await PollAsync(connection, query, cancellationToken).ConfigureAwait(False)
                Case "send"
                    If connection Is Nothing Then Return Refused("The connection is not known.")
                    ' The body is a form (data=<the call as JSON>), whatever content type the request names.
                    Dim form As New System.Net.Http.Formatting.FormDataCollection(Await request.Content.ReadAsStringAsync().ConfigureAwait(False))
                    Dim invocation = JObject.Parse(form.Get("data"))
                    Return JsonAnswer(Await HubServer.InvokeAsync(connection, invocation).ConfigureAwait(False))
                Case "abort"
                    Await HubServer.DisconnectAsync(connectionToken, True).ConfigureAwait(False)
                    Return New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent("")}
            End Select
            Return New HttpResponseMessage(HttpStatusCode.NotFound)
        End Function

        ''' <summary>Answers the messages after the client's cursor (messageId), waiting for some up to the connection timeout.</summary>
        Private Shared Async Function PollAsync(connection As ClientConnection, query As Dictionary(Of String, String), cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            Dim afterId As Long
            If query.ContainsKey("messageId") Then Long.TryParse(query("messageId"), afterId)
            Interlocked.Increment(connection.PollsWaiting)
            Try
                connection.LastSeenUtc = Date.UtcNow
                Dim taken = Await connection.TakeAsync(afterId, GlobalHost.Configuration.ConnectionTimeout, cancellationToken).ConfigureAwait(False)
                Return JsonAnswer(New JObject From {{"C", taken.Item1}, {"M", New JArray(taken.Item2)}})
            Finally
                connection.LastSeenUtc = Date.UtcNow
                Interlocked.Decrement(connection.PollsWaiting)
            End Try
        End Function

    End Class

End Namespace
