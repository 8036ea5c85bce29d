Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports GaldeLio.MyriadPlayoutMonitor6
Imports GaldeLio.MyriadPlayoutMonitor6.Connections
Imports GaldeLio.MyriadRemote6.Core
Imports Xunit

''' <summary>
''' Part 007, the status monitor: its connections poll a program's Web API, served here by a local
''' HTTP server on 127.0.0.1 at the port and path the monitor uses for that kind of program.
''' </summary>
Public Class Part007ConnectionTests

    <Fact>
    Public Sub PlayoutConnectionReadsVersionStatusAndCurrentItem()
        ' The listener is registered under this base path, so requests to any other path never
        ' reach it; the playout connection must build its URLs under this path for any answer to
        ' be found.
        Using api As New LocalApi("/BrMyriadPlayout/v6/api/")
            api.Answer("Application/GetVersion", "{""Result"":{""FileVersion"":""6.0.4.12""}}")
            api.Answer("Application/GetStatus", "{""Stations"":[{""StationName"":""Studio A"",""StationId"":3,""QaeCurrentMode"":""Auto""}]}")
            ' The key includes the query string, so this answer is found only if the connection
            ' asks with stationId=3, the StationId taken from the GetStatus answer above.
            api.Answer("Qae/GetCurrentItem?stationId=3",
                       "{""Result"":{""LogItem"":{""ItemTitle"":""Song"",""ItemSubTitle"":""Artist"",""MediaItem"":{""ImageLocations"":[{""Location"":""cover.jpg""}]}}}}")
            ' The XApiKey set here should come back as the X-API-Key header on every request;
            ' LocalApi records it as the last word of each entry.
            Dim connection As New PlayoutApplicationConnection(
                New ApplicationConnectionSettings(ApplicationTypeEnum.Playout, "127.0.0.1") With {.XApiKey = "read-key"})

            ' Waiting on StartupAsync lets its first round of calls finish before Shutdown, and
            ' the properties read afterwards keep the values from that round.
            connection.StartupAsync().Wait()
            connection.Shutdown()

            Assert.Equal(New Version(6, 0, 4, 12), connection.ApplicationVersion)
            ' The station's name and its QaeCurrentMode are combined: "Studio A" and "Auto" give
            ' "Studio A (Auto)".
            Assert.Equal("Studio A (Auto)", connection.StationName)
            ' The summary is the item's title and subtitle joined by CRLF.
            Assert.Equal("Song" & vbCrLf & "Artist", connection.Summary)
            Assert.Equal("cover.jpg", connection.NowPlayingImageLocation)
            Assert.IsType(Of MyriadPlayoutApplicationStatus)(connection.ApplicationStatus)
            ' The recorded order shows the sequence: the version is read first, then the status,
            ' then the current item for the station named in that status, each request carrying
            ' the key.
            Assert.Equal({"GET Application/GetVersion read-key", "GET Application/GetStatus read-key", "GET Qae/GetCurrentItem?stationId=3 read-key"},
                         api.Requests.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub PlayoutConnectionStatusFollowsTheStationMode()
        Using api As New LocalApi("/BrMyriadPlayout/v6/api/")
            api.Answer("Application/GetVersion", "{""Result"":{""FileVersion"":""6.0.0.1""}}")
            ' The current-item answer carries only a FailMessage; the first check below expects
            ' the Summary to show that message while the status stays OK.
            api.Answer("Qae/GetCurrentItem?stationId=3", "{""FailMessage"":""No item""}")
            Dim connection As New PlayoutApplicationConnection(New ApplicationConnectionSettings(ApplicationTypeEnum.Playout, "127.0.0.1"))
            ' Each call replaces the GetStatus answer and runs one startup and shutdown cycle on
            ' the same connection. It returns the status read before Shutdown, so one connection
            ' is checked against several answers in turn.
            Dim statusOf = Function(statusJson As String) As ConnectionStatusEnum
                               api.Answer("Application/GetStatus", statusJson)
                               connection.StartupAsync().Wait()
                               Dim status = connection.ConnectionStatus
                               connection.Shutdown()
                               Return status
                           End Function

            ' Mode Auto gives OK and Standby gives Standby; an empty station list or a JSON null
            ' gives Failed.
            Assert.Equal(ConnectionStatusEnum.OK, statusOf("{""Stations"":[{""StationId"":3,""QaeCurrentMode"":""Auto""}]}"))
            Assert.Equal("No item", connection.Summary)
            Assert.Equal(ConnectionStatusEnum.Standby, statusOf("{""Stations"":[{""StationId"":3,""QaeCurrentMode"":""Standby""}]}"))
            Assert.Equal(ConnectionStatusEnum.Failed, statusOf("{""Stations"":[]}"))
            Assert.Equal(ConnectionStatusEnum.Failed, statusOf("null"))
            ' After the null status answer, the Summary reports that there is no status
            ' information.
            Assert.Equal("No status information", connection.Summary)
        End Using
    End Sub

    <Fact>
    Public Sub PlayoutConnectionWithNothingPlayingStaysOk()
        ' A running station with no current item answers an empty result.
        Using api As New LocalApi("/BrMyriadPlayout/v6/api/")
            api.Answer("Application/GetVersion", "{""Result"":{""FileVersion"":""6.0.0.1""}}")
            api.Answer("Application/GetStatus", "{""Stations"":[{""StationName"":""Studio A"",""StationId"":3,""QaeCurrentMode"":""Auto""}]}")
            ' Both Result and FailMessage are null here, unlike the FailMessage-only answer in the
            ' previous test, and the status is still expected to be OK.
            api.Answer("Qae/GetCurrentItem?stationId=3", "{""Result"":null,""FailMessage"":null}")
            Dim connection As New PlayoutApplicationConnection(New ApplicationConnectionSettings(ApplicationTypeEnum.Playout, "127.0.0.1"))

            connection.StartupAsync().Wait()
            ' The status is read before Shutdown, as in the other tests.
            Dim status = connection.ConnectionStatus
            connection.Shutdown()

            Assert.Equal(ConnectionStatusEnum.OK, status)
            Assert.Equal("Studio A (Auto)", connection.StationName)
        End Using
    End Sub

    <Fact>
    Public Sub FailedCallsMarkTheConnectionFailedWithTheReason()
        Using api As New LocalApi("/BrMyriadPlayout/v6/api/")
            Dim connection As New PlayoutApplicationConnection(New ApplicationConnectionSettings(ApplicationTypeEnum.Playout, "127.0.0.1"))

            ' A 500 on the very first call puts the host and the status code's name into the
            ' Summary.
            api.Answer("Application/GetVersion", "{}", HttpStatusCode.InternalServerError)
            connection.StartupAsync().Wait()
            connection.Shutdown()
            Assert.Equal("Cannot connect to 127.0.0.1 code InternalServerError", connection.Summary)
            ' Without an XApiKey the entry would read "GET Application/GetStatus " with a trailing
            ' space, so this checks that GetStatus was never asked after the version call failed.
            Assert.DoesNotContain("GET Application/GetStatus ", api.Requests)

            api.Answer("Application/GetVersion", "{""Result"":{""FileVersion"":""6.0.0.1""}}")
            ' Once the version call succeeds, a 404 from GetStatus gives Failed, and the Summary
            ' reads "error" instead of "code", so the two failure points are worded differently.
            api.Answer("Application/GetStatus", "", HttpStatusCode.NotFound)
            connection.StartupAsync().Wait()
            Assert.Equal(ConnectionStatusEnum.Failed, connection.ConnectionStatus)
            connection.Shutdown()
            Assert.StartsWith("Cannot connect to 127.0.0.1 error ", connection.Summary)
        End Using
    End Sub

    <Fact>
    Public Sub ManagementServiceConnectionReadsSettingsAndScheduledTasks()
        Using api As New LocalApi("/BrMyriadPlayoutManagement/v6/api/")
            ' The helper answers version, status, settings and scheduled tasks, the four calls the
            ' management service connection is expected to make.
            ServeManagementService(api, enableManualStart:=True)
            Dim connection As New PlayoutServiceApplicationConnection(New ApplicationConnectionSettings(ApplicationTypeEnum.ManagementService, "127.0.0.1"))

            connection.StartupAsync().Wait()
            Dim status = connection.ConnectionStatus
            connection.Shutdown()

            Assert.Equal(ConnectionStatusEnum.OK, status)
            Assert.Equal(New Version(6, 1, 0, 0), connection.ApplicationVersion)
            Assert.True(connection.EnableManualMyriadTaskStart)
            ' References come from the Result array of GetScheduledMyriadTasks, in order: 7, then
            ' 9.
            Assert.Equal({7, 9}, connection.MyriadTasks.Select(Function(t) t.Reference).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' The remote edit server answers on https (port 6947), which has no certificate here, so its
    ''' status is handed to the connection's own processing with a base address on this server.
    ''' </summary>
    <Fact>
    Public Sub ResConnectionReadsSessionsAndAsksForTheSiteNameUntilItHasOne()
        Using api As New LocalApi("/BrMyriadRES/v6/api/")
            api.Answer("Session/GetSessions", "[{},{}]")
            api.Answer("Application/GetAnywhereSiteName", "{""Result"":""""}")
            ' The subclass swaps in the shared HTTP controller and exposes the protected
            ' status-processing step, so the test drives processing directly instead of polling.
            Dim connection As New ResConnectionOnLocalApi(New ApplicationConnectionSettings(ApplicationTypeEnum.RES, "127.0.0.1"))
            ' This is a plain http base URL on the local server, in place of the https address the
            ' settings would give.
            Dim baseUrl = "http://127.0.0.1:9180/BrMyriadRES/v6/api/"

            ' Processing reads CurrentConnectionsCount into the status and fetches the sessions.
            ' While the site name is empty, StationName stays Nothing.
            connection.ProcessStatusAsync(baseUrl, "{""CurrentConnectionsCount"":2}").Wait()
            Assert.Equal(ConnectionStatusEnum.OK, connection.ConnectionStatus)
            Assert.Equal(2, DirectCast(connection.ResApplicationStatus, MyriadResApplicationStatus).CurrentConnectionsCount)
            ' Two empty JSON objects in the sessions array count as two sessions.
            Assert.Equal(2, connection.Sessions.Count)
            Assert.Null(connection.StationName)

            api.Answer("Application/GetAnywhereSiteName", "{""Result"":""abc""}")
            ' In two more rounds, the first gets "abc" and builds the station name from it, and
            ' the second does not ask again. The site name is therefore requested twice in all,
            ' while sessions are fetched in each of the three rounds.
            connection.ProcessStatusAsync(baseUrl, "{}").Wait()
            connection.ProcessStatusAsync(baseUrl, "{}").Wait()
            ' A fixed domain is appended to the site name.
            Assert.Equal("abc.myriadanywhere.com", connection.StationName)
            Assert.Equal(2, api.Requests.Where(Function(r) r.StartsWith("GET Application/GetAnywhereSiteName")).Count())
            Assert.Equal(3, api.Requests.Where(Function(r) r.StartsWith("GET Session/GetSessions")).Count())
        End Using
    End Sub

    Private NotInheritable Class ResConnectionOnLocalApi
        Inherits ResApplicationConnection

        Public Sub New(settings As ApplicationConnectionSettings)
            MyBase.New(settings)
            ' The assignment comes after MyBase.New, so it replaces any client the base
            ' constructor set.
            _HttpClient = GaldeLio.Common6.HttpController.Instance
        End Sub

        Public Function ProcessStatusAsync(baseUrl As String, statusJson As String) As Task
            ' This only forwards to the protected method, so tests can pass any base URL and
            ' status text.
            Return DoProcessAppStatusStringWorkAsync(baseUrl, statusJson)
        End Function

    End Class

    ''' <summary>
    ''' Canned answers for the management service, the same for every test that uses it.
    ''' </summary>
    Private Shared Sub ServeManagementService(api As LocalApi, enableManualStart As Boolean)
        api.Answer("Application/GetVersion", "{""Result"":{""FileVersion"":""6.1.0.0""}}")
        api.Answer("Application/GetStatus", "{}")
        ' The Boolean is lowercased because ToString gives "True" or "False", which are not JSON
        ' literals.
        api.Answer("Application/GetSettings", $"{{""EnableManualMyriadTaskStart"":{enableManualStart.ToString().ToLowerInvariant()}}}")
        api.Answer("Myriadtasks/GetScheduledMyriadTasks", "{""Result"":[{""Reference"":7},{""Reference"":9}]}")
    End Sub

    ''' <summary>
    ''' A program's Web API on 127.0.0.1:9180 under one base path: canned JSON answers by path and
    ''' query, and a record of each request ("METHOD path?query X-API-Key").
    ''' </summary>
    Private NotInheritable Class LocalApi
        Implements IDisposable

        ''' <summary>
        ''' Not ReadOnly, because the constructor creates a new listener on each retry.
        ''' </summary>
        Private _Listener As HttpListener
        Private ReadOnly _BasePath As String
        ''' <summary>
        ''' The key is the path and query after the base path; the value is the status code and body
        ''' to send.
        ''' </summary>
        Private ReadOnly _Answers As New Dictionary(Of String, Tuple(Of HttpStatusCode, String))
        ''' <summary>
        ''' The serving thread appends to this list while the test thread reads it, so every access
        ''' takes the lock.
        ''' </summary>
        Private ReadOnly _Requests As New List(Of String)

        Public Sub New(basePath As String)
            _BasePath = basePath
            ' Another test may hold the port for a moment: wait for it, for a bounded time.
            Dim deadline = DateTime.UtcNow.AddSeconds(60)
            Do
                ' A listener is created fresh on every attempt, because a failed one is closed
                ' before the retry and a closed HttpListener cannot be started again.
                _Listener = New HttpListener
                _Listener.Prefixes.Add("http://127.0.0.1:9180" & basePath)
                Try
                    _Listener.Start()
                    Exit Do
                Catch ex As Exception When (TypeOf ex Is HttpListenerException OrElse TypeOf ex Is Sockets.SocketException) AndAlso DateTime.UtcNow < deadline
                    _Listener.Close()
                    Thread.Sleep(250)
                End Try
            Loop
            ' The thread is marked as background so it never keeps the test process alive. It ends
            ' when Dispose closes the listener.
            Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
            serving.Start()
        End Sub

        Public Sub Answer(pathAndQuery As String, json As String, Optional status As HttpStatusCode = HttpStatusCode.OK)
            SyncLock _Answers
                ' Assigning by key replaces any earlier answer, which lets a test change an answer
                ' between rounds.
                _Answers(pathAndQuery) = Tuple.Create(status, json)
            End SyncLock
        End Sub

        Public ReadOnly Property Requests As List(Of String)
            Get
                SyncLock _Requests
                    ' A copy is taken under the lock, so callers can enumerate it while the server
                    ' thread keeps adding.
                    Return _Requests.ToList()
                End SyncLock
            End Get
        End Property

        Private Sub Serve()
            While _Listener.IsListening
                Dim context As HttpListenerContext
                Try
                    ' GetContext blocks. Closing the listener makes it throw one of the caught
                    ' exceptions, which ends the loop and the thread.
                    context = _Listener.GetContext()
                Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                    Return
                End Try
                ' With base path "/BrMyriadPlayout/v6/api/", a request for
                ' "/BrMyriadPlayout/v6/api/Qae/GetCurrentItem?stationId=3" gives the key
                ' "Qae/GetCurrentItem?stationId=3".
                Dim key = context.Request.Url.PathAndQuery.Substring(_BasePath.Length)
                SyncLock _Requests
                    ' A missing header interpolates as an empty string, so such an entry ends with
                    ' a space.
                    _Requests.Add($"{context.Request.HttpMethod} {key} {context.Request.Headers("X-API-Key")}")
                End SyncLock
                Dim found As Tuple(Of HttpStatusCode, String) = Nothing
                SyncLock _Answers
                    ' An unknown key is answered with 404 and an empty body.
                    If Not _Answers.TryGetValue(key, found) Then found = Tuple.Create(HttpStatusCode.NotFound, "")
                End SyncLock
                Dim body = Encoding.UTF8.GetBytes(found.Item2)
                context.Response.StatusCode = CInt(found.Item1)
                context.Response.ContentType = "application/json; charset=utf-8"
                ' The length is set before any body bytes are written.
                context.Response.ContentLength64 = body.Length
                context.Response.OutputStream.Write(body, 0, body.Length)
                ' Close finishes the response.
                context.Response.Close()
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing stops listening and unblocks GetContext in the serving thread.
            _Listener.Close()
        End Sub

    End Class

End Class
