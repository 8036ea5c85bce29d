Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Threading
Imports System.Web.Http
Imports System.Web.Http.Dispatcher
Imports GaldeLio.MyriadOCP6d.OCP
Imports Newtonsoft.Json.Linq
Imports Owin
Imports Xunit

''' <summary>
''' Part 003's Web API (the StartupWebApp it joins from part 008, served in memory by Web API's
''' HttpServer): the station calls part 005 makes and the shutdown call part 008 makes. The
''' engine reads the running program through My.Application, and WPF allows one Application per
''' process, which other parts' tests make too; so the program's Application, its engine and the
''' API run in an application domain of their own.
''' </summary>
Public Class Part003ApiTests
    Implements IDisposable

    Private ReadOnly _Domain As AppDomain
    Private ReadOnly _Host As Part003ApiHost

    Public Sub New()
        _Domain = AppDomain.CreateDomain("part003-api-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part003ApiHost).Assembly.FullName, GetType(Part003ApiHost).FullName), Part003ApiHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub NowPlayingAnswersTheStationsCurrentItem()
        Dim answer = _Host.Send("GET", "Station/NowPlaying?stationId=1")

        Assert.StartsWith("200 ", answer)
        Dim item = JObject.Parse(answer.Substring(4))
        Assert.Equal("Blue Monday", item.Value(Of String)("ItemTitle"))
        Assert.Equal("New Order", item("Artists")(0).ToString)
        Assert.Equal(CStr(CInt(GaldeLio.MyriadCore6.MyriadItemTypes.Song)), item.Value(Of String)("ItemType"))
        Assert.Equal("New Order", item.Value(Of String)("ArtistNames"))
    End Sub

    <Fact>
    Public Sub ProcessStringUsesTheStationAndUnknownStationsAreNotFound()
        Assert.Equal("200 ""Blue Monday / New Order""", _Host.Send("POST", "Station/ProcessString?stationId=1&stringEncoding=None&str=" & Uri.EscapeDataString("<OCP_NOW_ITEMTITLE> / <OCP_NOW_ARTISTNAMES>")))
        Assert.StartsWith("404 ", _Host.Send("GET", "Station/NowPlaying?stationId=2"))
    End Sub

    <Fact>
    Public Sub AForcedUpdateRewritesTheOutputsThoughNothingNewArrived()
        Dim written = _Host.AddFileOutput("<OCP_NOW_ITEMTITLE>")
        Assert.Equal("200 true", _Host.Send("POST", "Station/UpdateOutputs?stationId=1&forceUpdate=true"))
        IO.File.Delete(written)

        Assert.Equal("200 true", _Host.Send("POST", "Station/UpdateOutputs?stationId=1&forceUpdate=true"))

        Assert.Equal("Blue Monday", IO.File.ReadAllText(written).Trim())
    End Sub

    <Fact>
    Public Sub AStationWithoutAnOcpEnablerCodeIsNotAdded()
        Assert.False(_Host.AddStation(3))
        Assert.StartsWith("404 ", _Host.Send("GET", "Station/NowPlaying?stationId=3"))
    End Sub

    <Fact>
    Public Sub RequestShutdownRefusesAKeyThatIsNotTheLaunchKey()
        Dim answer = _Host.Send("GET", "Application/RequestShutdown?validationKey=not-the-key")

        Assert.StartsWith("200 ", answer)
        Dim result = JObject.Parse(answer.Substring(4))
        Assert.False(result.Value(Of Boolean)("Result"))
        Assert.True(_Host.DatabaseStillOpen, "a refused request shut the program down")
    End Sub

End Class

''' <summary>The program's Application, one station playing a song, and the part's Web API, made in the test's own domain.</summary>
Public Class Part003ApiHost
    Inherits MarshalByRefObject

    Private ReadOnly _App As GaldeLio.MyriadOCP6d.Application
    Private ReadOnly _Api As HttpMessageInvoker

    Public Sub New()
        _App = New GaldeLio.MyriadOCP6d.Application()
        _App.LoggingBasePath = IO.Path.Combine(IO.Path.GetTempPath(), "Part003Logs")
        _App.MyriadDatabase = New GaldeLio.MyriadDatabaseCore6.MyriadDatabase(Nothing, New GaldeLio.MyriadDatabaseCore6.SharedSettings.FileLocationsClass, Nothing)
        _App.MyriadDatabase.OpenDatabaseAsync("Part003-" & Guid.NewGuid.ToString("N"), "Data Source=(local)", New GaldeLio.MyriadDatabaseCore6.OpenDatabaseParams(True, True)).Wait()
        OcpEngine.Current.OCPStations.Add(Part003OutputsTests.StationPlaying("Blue Monday", "New Order"))

        _Api = InMemoryApi.Create(GetType(OcpEngine).Assembly, "GaldeLio.MyriadOCP6d.Connections.StartupWebApp")
    End Sub

    Public ReadOnly Property DatabaseStillOpen As Boolean
        Get
            Return _App.MyriadDatabase IsNot Nothing AndAlso _App.MyriadDatabase.IsOpen
        End Get
    End Property

    ''' <summary>Adds a station through the engine, as its settings load does; False when the engine refuses it.</summary>
    Public Function AddStation(stationId As Integer) As Boolean
        Dim station As New OCPStation(_App.MyriadDatabase, stationId, False) With {
            .StationInfo = New GaldeLio.MyriadDatabaseCore6.StationInfo With {.StationId = stationId, .StationName = "Station " & stationId},
            .Settings = New GaldeLio.MyriadDatabaseCore6.OCP.OCPStationSettings With {.StationId = stationId, .StationReference = "StationId" & stationId}}
        Return OcpEngine.Current.AddStationAsync(_App.MyriadDatabase, station).Result
    End Function

    ''' <summary>Gives the station a File output writing the template to a new file, as the loader adds outputs; answers the file's path.</summary>
    Public Function AddFileOutput(template As String) As String
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "part003-api-" & Guid.NewGuid.ToString("N"))).FullName
        IO.File.WriteAllText(IO.Path.Combine(folder, "template.txt"), template)
        Dim output As New GaldeLio.MyriadOCP6d.Outputs.FileFtpOutput() With {.Station = OcpEngine.Current.OCPStations(0)}
        output.Settings.Files.Add(New GaldeLio.MyriadDatabaseCore6.OCP.Outputs.FileFtpFileSettings With {.SourceFile = IO.Path.Combine(folder, "template.txt"), .DestinationFile = IO.Path.Combine(folder, "out.txt")})
        output.Station.AddOutput(output)
        Return IO.Path.Combine(folder, "out.txt")
    End Function

    Private _WebHost As IDisposable

    ''' <summary>Runs the station and serves the part's web host as its engine does (WebApp.Start of its StartupWebApp), on 127.0.0.1 at the port given, else a free one; answers the port.</summary>
    Public Function Serve(Optional port As Integer = 0) As Integer
        ' The station runs as the engine runs it once its enabler code is accepted (the stand-in refuses every code).
        OcpEngine.Current.OCPStations(0).Initialise(_App.LoggingBasePath)
        If port = 0 Then port = FreePort()
        Dim startup = GetType(OcpEngine).Assembly.GetType("GaldeLio.MyriadOCP6d.Connections.StartupWebApp", True)
        Dim start = GetType(Microsoft.Owin.Hosting.WebApp).GetMethod("Start").MakeGenericMethod(startup)
        _WebHost = DirectCast(start.Invoke(Nothing, {$"http://127.0.0.1:{port}/{GaldeLio.MyriadCore6.Connections.SharedFn.OcpServiceBasePathv6}/"}), IDisposable)
        Return port
    End Function

    Public Sub StopServing()
        _WebHost?.Dispose()
    End Sub

    ''' <summary>The answer as "status body".</summary>
    Public Function Send(method As String, pathAndQuery As String) As String
        Dim request As New HttpRequestMessage(New HttpMethod(method), "http://localhost:9180/api/" & pathAndQuery)
        request.Properties("MS_IsLocal") = New Lazy(Of Boolean)(Function() True)
        Dim response = _Api.SendAsync(request, CancellationToken.None).Result
        Return $"{CInt(response.StatusCode)} {response.Content?.ReadAsStringAsync().Result}"
    End Function

End Class

''' <summary>
''' Part 001's OCP link to part 003's hub over HTTP on 127.0.0.1: 003's web host (its own
''' StartupWebApp, started as its engine starts it) serves the hub through the SignalR stand-in, and
''' 001's Ocp6Connection, made as the daemon makes it for an on-air station, connects to it with the
''' served SignalR client. Each program's Application lives in an application domain of its own.
''' </summary>
Public Class Part003OcpLinkTests
    Implements IDisposable

    Private ReadOnly _OcpDomain As AppDomain = NewDomain("part003-ocp-")
    Private ReadOnly _PlayoutDomain As AppDomain = NewDomain("part001-ocp-")
    Private ReadOnly _Ocp As Part003ApiHost
    Private ReadOnly _Playout As Part001OnAirHost
    Private ReadOnly _Address As String

    Public Sub New()
        _Ocp = DirectCast(_OcpDomain.CreateInstanceAndUnwrap(GetType(Part003ApiHost).Assembly.FullName, GetType(Part003ApiHost).FullName), Part003ApiHost)
        _Address = "127.0.0.1:" & _Ocp.Serve()
        _Playout = DirectCast(_PlayoutDomain.CreateInstanceAndUnwrap(GetType(Part001OnAirHost).Assembly.FullName, GetType(Part001OnAirHost).FullName), Part001OnAirHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Playout.ReleaseOcp()
        AppDomain.Unload(_PlayoutDomain)
        _Ocp.StopServing()
        AppDomain.Unload(_OcpDomain)
    End Sub

    ''' <summary>Station 1's current item as 003's Station/NowPlaying answers it, once it is the title (or after 20 s).</summary>
    Private Function NowPlayingOnceItIs(title As String) As String
        Dim deadline = Date.UtcNow.AddSeconds(20)
        Dim answer As String
        Do
            answer = _Ocp.Send("GET", "Station/NowPlaying?stationId=1")
            If answer.Contains($"""ItemTitle"":""{title}""") OrElse Date.UtcNow > deadline Then Return answer
            Thread.Sleep(200)
        Loop
    End Function

    <Fact>
    Public Sub NowPlayingSentByThePlayoutReachesTheOcpStation()
        ' What the station plays when the link connects is sent with all its information.
        Assert.StartsWith("CommandSuccess|", _Playout.Perform("ONAIR SetOcp|1|[{""Title"":""Temptation"",""Artist"":""New Order""}]"))
        Assert.True(_Playout.ConnectOcp(_Address, "StationId1"), "the OCP link did not connect")
        Assert.Contains("""ItemTitle"":""Temptation""", NowPlayingOnceItIs("Temptation"))

        ' Then each new now-playing list is sent on its own.
        Assert.StartsWith("CommandSuccess|", _Playout.Perform("ONAIR SetOcp|1|[{""Title"":""Ceremony"",""Artist"":""New Order""}]"))
        Assert.Contains("""ItemTitle"":""Ceremony""", NowPlayingOnceItIs("Ceremony"))
    End Sub

    <Fact>
    Public Sub AStationWhoseOutputsSucceedShowsNoIssueOnThePlayout()
        Assert.True(_Playout.ConnectOcp(_Address, "StationId1"), "the OCP link did not connect")
        ' The station's outputs status is pushed to the link as it changes (while its new output updates, then Success).
        _Ocp.AddFileOutput("<OCP_NOW_ITEMTITLE>")
        Dim expected = $"{CInt(GaldeLio.MyriadCore6.Ocp.Station.OcpStationOutputsStatusEnum.Success)}|"
        Dim deadline = Date.UtcNow.AddSeconds(20)
        Dim heard = False, status As String
        Do
            Thread.Sleep(200)
            status = _Playout.OcpStatus()
            heard = heard OrElse status <> "0|" ' as the link stands before it hears a status
        Loop Until (heard AndAlso status = expected) OrElse Date.UtcNow > deadline
        Assert.Equal(expected, status)
    End Sub

    <Fact>
    Public Sub NowPlayingSetThroughTheHubSucceedsForAKnownStationAndFailsForAnUnknownOne()
        Using connection As New Microsoft.AspNet.SignalR.Client.HubConnection($"http://{_Address}/{GaldeLio.MyriadCore6.Connections.SharedFn.OcpServiceBasePathv6}/")
            Dim hub = connection.CreateHubProxy("OcpStationManager")
            connection.Start().Wait(TimeSpan.FromSeconds(30))

            Dim answer = Function(reference As String) hub.Invoke(Of GaldeLio.Common6.BooleanResult)("SetNowPlaying", reference, New List(Of Object)).Result
            Assert.True(answer("StationId1").Success)
            Dim unknown = answer("StationId9")
            Assert.Equal("False Station not found", $"{unknown.Success} {unknown.FailMessage}")
        End Using
    End Sub

    <Fact>
    Public Sub NowPlayingSentThroughTheHubTakesTheLibrariesTypesAndRefusesOtherTypesItNames()
        Using connection As New Microsoft.AspNet.SignalR.Client.HubConnection($"http://{_Address}/{GaldeLio.MyriadCore6.Connections.SharedFn.OcpServiceBasePathv6}/")
            Dim hub = connection.CreateHubProxy("OcpStationManager")
            connection.Start().Wait(TimeSpan.FromSeconds(30))

            Dim send = Function(items As String) hub.Invoke(Of GaldeLio.Common6.BooleanResult)("SetNowPlaying", "StationId1", JArray.Parse(items))
            Assert.True(send("[{""$type"":""GaldeLio.MyriadDatabaseCore6.LogItem, GaldeLio.MyriadDatabaseCore6"",""ItemTitle"":""Ceremony""}]").Result.Success)
            Assert.ThrowsAny(Of Exception)(Sub() send("[{""ItemTitle"":""Ceremony"",""EndTriggers"":[{""$type"":""System.Text.StringBuilder, mscorlib""}]}]").GetAwaiter().GetResult())
        End Using
    End Sub

    <Fact>
    Public Sub AMethodTheHubDoesNotHaveAnswersAnErrorToTheClient()
        Using connection As New Microsoft.AspNet.SignalR.Client.HubConnection($"http://{_Address}/{GaldeLio.MyriadCore6.Connections.SharedFn.OcpServiceBasePathv6}/")
            Dim hub = connection.CreateHubProxy("OcpStationManager")
            connection.Start().Wait(TimeSpan.FromSeconds(30))

            Dim failure = Assert.ThrowsAny(Of Exception)(Sub() hub.Invoke(Of Boolean)("SetNoSuchThing", "StationId1").GetAwaiter().GetResult())
            Assert.Contains("SetNoSuchThing", failure.Message)
        End Using
    End Sub

End Class
