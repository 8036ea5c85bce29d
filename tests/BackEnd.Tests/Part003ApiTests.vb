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

    ''' <summary>The answer as "status body".</summary>
    Public Function Send(method As String, pathAndQuery As String) As String
        Dim request As New HttpRequestMessage(New HttpMethod(method), "http://localhost:9180/api/" & pathAndQuery)
        request.Properties("MS_IsLocal") = New Lazy(Of Boolean)(Function() True)
        Dim response = _Api.SendAsync(request, CancellationToken.None).Result
        Return $"{CInt(response.StatusCode)} {response.Content?.ReadAsStringAsync().Result}"
    End Function

End Class
