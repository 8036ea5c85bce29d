Imports System.Net.Http
Imports System.Threading
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6d.Connections.Api
Imports GaldeLio.MyriadPlayout6d.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports Microsoft.AspNet.SignalR.Hubs
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Part 001's Web API controllers (application, log, automation engine and media library) and its SignalR hub on
''' station 1, whose log holds two items. They find the station and the database through
''' My.Application, so the daemon's Application lives in an application domain of its own (as in
''' Part001OnAirTests).
''' </summary>
Public Class Part001ApiTests
    Implements IDisposable

    Private ReadOnly _Domain As AppDomain
    Private ReadOnly _Host As Part001ApiHost

    Public Sub New()
        _Domain = AppDomain.CreateDomain("part001-api-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part001ApiHost).Assembly.FullName, GetType(Part001ApiHost).FullName), Part001ApiHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub MediaItemInsertedAtAPositionIsReadBackInItsPlace()
        Assert.Equal("True|", _Host.InsertMediaItem(positionIndex:=1, mediaId:=7))

        Assert.Equal("5,7,6", _Host.ReadItemsMediaIds())
    End Sub

    <Fact>
    Public Sub LogRequestsForBadHoursPositionsAndItemsAreRefused()
        Assert.StartsWith("False|", _Host.InsertMediaItem(positionIndex:=5, mediaId:=7))
        Assert.Equal("5,6", _Host.ReadItemsMediaIds())
        Assert.StartsWith("False|Invalid", _Host.InsertMediaItem(positionIndex:=0, mediaId:=7, logHourSequence:=0))
        ' A reference no log item has is not found (its sequence base reads 0).
        Assert.Equal("False|" & GaldeLio.MyriadDatabaseCore6.My.Resources.DatabaseResources.ItemNotFoundText, _Host.SetChainTypeOfUnknownItem())
    End Sub

    <Fact>
    Public Sub AnItemsChainTypeSetThroughTheLogApiIsReadBackByReadItems()
        Assert.Equal("True|", _Host.SetChainTypeOfItem(mediaId:=6, chainType:=LogItemChainTypeEnum.Segue))

        Assert.Equal($"5:{CInt(LogItemChainTypeEnum.Manual)},6:{CInt(LogItemChainTypeEnum.Segue)}", _Host.ReadItemsChainTypes())
    End Sub

    <Fact>
    Public Sub ApplicationStatusIsReadAsTheStatusMonitorReadsIt()
        Dim answer = _Host.Send("GET", "Application/GetStatus")

        Assert.StartsWith("200 ", answer)
        Dim status = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GaldeLio.MyriadPlayoutMonitor6.MyriadPlayoutApplicationStatus)(answer.Substring(4))
        Dim station = Assert.Single(status.Stations)
        Assert.Equal("Studio", station.StationName)
        Assert.Equal(1, station.StationId)
        Assert.Equal(OnAirControl.StatusEnum.NotController, station.OnAirStatus)
    End Sub

    <Fact>
    Public Sub RequestShutdownWithAWrongKeyIsRefused()
        Dim answer = _Host.Send("POST", "Application/RequestShutdown?validationKey=not-the-key")

        Assert.StartsWith("200 ", answer)
        Assert.False(Newtonsoft.Json.Linq.JObject.Parse(answer.Substring(4)).Value(Of Boolean)("Result"))
    End Sub

    <Fact>
    Public Sub QaeModeChangedIsReadBackAndAStationNotOpenHasNone()
        Assert.Equal("Auto", _Host.ChangeAndReadMode(1, DbCoreShared.QaeModeEnum.Auto))

        Assert.Equal("Inactive|" & GaldeLio.MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText, _Host.ReadMode(2))
    End Sub

    <Fact>
    Public Sub MediaExtroSetThroughTheApiIsStoredAndNeedsAWriteKey()
        Dim answer = _Host.SendToApi("POST", "Media/SetItemExtroRelative?mediaId=7&extroOffset=12.5", Part001ApiHost.WriteKey)
        Assert.True(answer.StartsWith("200 "), answer)
        Assert.True(JObject.Parse(answer.Substring(4)).Value(Of Boolean)("Result"), answer)
        ' 12.5 s back from the end of the three-minute item.
        Assert.Equal(TimeSpan.Parse("00:02:47.5"), _Host.ExtroStartOf(7))

        Assert.StartsWith("401 ", _Host.SendToApi("POST", "Media/SetItemExtroRelative?mediaId=7&extroOffset=1", Part001ApiHost.ReadKey))
        Assert.Equal(TimeSpan.Parse("00:02:47.5"), _Host.ExtroStartOf(7))
    End Sub

    <Fact>
    Public Sub HubCallerListsTheOpenStationsOnlyOnceAuthenticated()
        ' The hub is made for each call, as SignalR makes it; what a call sets on the caller's state is there for its next call.
        Assert.Equal("False|Not authenticated", _Host.OpenStationsForCaller("caller-1", authenticateFirst:=False))
        Assert.Equal("True|Studio", _Host.OpenStationsForCaller("caller-2", authenticateFirst:=True))
        ' A password that is not the user's signs no one in.
        Assert.Equal("not signed in: Not authenticated", _Host.OpenStationsForCaller("caller-3", authenticateFirst:=True, password:="off air"))
        ' A client sends its caller state with each call: one whose state says it is authenticated is not, until it signs in.
        Assert.Equal("False|Not authenticated", _Host.OpenStationsForCaller("caller-4", authenticateFirst:=False, stateSaysAuthenticated:=True))
    End Sub

    <Fact>
    Public Sub HubWritesAClockThatNamesOnlyTheLibrariesTypes()
        Assert.Equal("written", _Host.WriteClockForCaller("caller-5", endTrigger:=Nothing))
        Assert.StartsWith("Error resolving type specified in JSON 'System.Text.StringBuilder", _Host.WriteClockForCaller("caller-6", New Text.StringBuilder("Fade")))
    End Sub

    <Fact>
    Public Sub HubAnswersItsCurrentTimeAsAGoodAnswer()
        Assert.True(_Host.CurrentTimeAnswerSucceeds())
    End Sub

End Class

''' <summary>The daemon's Application with station 1 open (log with items 5 and 6 in one hour, automation engine), media item 7 in the library, and the part's Web API.</summary>
Public Class Part001ApiHost
    Inherits MarshalByRefObject

    Public Const Hour As Integer = 2026121410

    Public Sub New()
        Dim app As New GaldeLio.MyriadPlayout6d.Application()
        Dim database As New MyriadDatabase
        ' The daemon sets its database when it opens it at start; here it is set as that start would.
        GetType(GaldeLio.MyriadPlayout6d.Application).GetProperty("MyriadDatabase").SetValue(app, database)
        Dim log = database.GetSharedPlayoutLog(1, True)
        log.WriteNewItem(New LogItem With {.MediaId = 5, .ItemSequence = New LogItemSequence(Hour, 100)}, True)
        log.WriteNewItem(New LogItem With {.MediaId = 6, .ItemSequence = New LogItemSequence(Hour, 200)}, True)
        Dim station As New ActiveStationInfo(database, New StationInfo With {.StationId = 1, .StationName = "Studio"}, Nothing, Nothing, Nothing, app, True) With {
            .OnAir = New OnAirControl, .MyriadLog = log, .Qae = New QnxtAudioEngine(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)}
        app.ActiveStations.Add(1, station)
        OpenDirectoryWithUser(app, "studio")
        ' The status monitor calls with the read key the engine wrote for its location.
        AuthorizeByApiKeyAttribute.ReadAuthorizationApiKeys.Add(ReadKey)
        AuthorizeByApiKeyAttribute.WriteAuthorizationApiKeys.Add(WriteKey)
        database.Media.WriteItem(New MediaItem With {.MediaId = 7, .ItemTitle = "Blue Monday",
            .MediaLength = New MediaLength With {.End = TimeSpan.FromMinutes(3), .Length = TimeSpan.FromMinutes(3)}}, Nothing, MyriadMedia.WriteMediaItemFlags.None)
        _Media = database.Media
        _Api = InMemoryApi.Create(GetType(GaldeLio.MyriadPlayout6d.Application).Assembly, "GaldeLio.MyriadPlayout6d.Connections.StartupWebApp")
    End Sub

    Public Const ReadKey As String = "read-key"
    Public Const WriteKey As String = "part001-write-key"
    Private ReadOnly _Api As HttpMessageInvoker
    Private ReadOnly _Media As MyriadMedia

    ''' <summary>The part's Web API's answer (to a caller with the read key) as "status body".</summary>
    Public Function Send(method As String, pathAndQuery As String) As String
        Return SendToApi(method, pathAndQuery, ReadKey)
    End Function

    ''' <summary>The part's Web API's answer as "status body".</summary>
    Public Function SendToApi(method As String, pathAndQuery As String, apiKey As String) As String
        Dim request As New HttpRequestMessage(New HttpMethod(method), "http://localhost:9180/api/" & pathAndQuery)
        request.Headers.Add(AuthorizeByApiKeyAttribute.ApiKeyHeaderName, apiKey)
        request.Properties("MS_IsLocal") = New Lazy(Of Boolean)(Function() True)
        Thread.CurrentPrincipal = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(""), Nothing)
        Dim response = _Api.SendAsync(request, CancellationToken.None).Result
        Return $"{CInt(response.StatusCode)} {response.Content?.ReadAsStringAsync().Result}"
    End Function

    Public Function ExtroStartOf(mediaId As Integer) As TimeSpan
        Return _Media.ReadItem(mediaId, True).Extro.Start
    End Function

    ''' <summary>Gives the daemon a directory holding the user (password "on air"), as the daemon opens it at start.</summary>
    Friend Shared Sub OpenDirectoryWithUser(app As GaldeLio.MyriadPlayout6d.Application, loginName As String)
        Dim directory As New GaldeLio.Directory6.DirectoryDatabase
        directory.WriteContactAsync(New GaldeLio.Directory6.Contact With {.LoginName = loginName, .AllowLogin = True, .PasswordMd5 = GaldeLio.Directory6.DirectoryShared.CreateMd5Hash("on air")}, True).Wait()
        GetType(GaldeLio.MyriadPlayout6d.Application).GetProperty("DirectoryDatabase", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(app, directory)
    End Sub

    ''' <summary>Signs the caller in and writes a clock (with an item holding the end trigger, when given) as a client sends it; "written", or why not.</summary>
    Public Function WriteClockForCaller(connectionId As String, endTrigger As Object) As String
        Dim hub As New PlayoutManager With {.Context = New HubCallerContext(connectionId)}
        hub.Authenticate("studio", GaldeLio.Directory6.DirectoryShared.CreateMd5Hash("on air")).Wait()
        Dim clock As New Schedule.Clock With {.ClockName = "Drive", .StationId = 1}
        If endTrigger IsNot Nothing Then clock.ClockItems.Add(New LogItem With {.EndTriggers = New List(Of Object) From {endTrigger}})
        Try
            Dim written = hub.WriteClockWithFlags(JObject.FromObject(clock, New Newtonsoft.Json.JsonSerializer With {.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto}), Nothing).Result
            Return If(written.Result > 0, "written", written.FailOrExceptionMessage)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>Lists the open stations through the hub for the caller (signing it in first through the hub as the studio's user with the password's hash when asked); "Success|names" or "Success|message".</summary>
    Public Function OpenStationsForCaller(connectionId As String, authenticateFirst As Boolean, Optional password As String = "on air", Optional stateSaysAuthenticated As Boolean = False) As String
        If authenticateFirst Then
            Dim signIn = New PlayoutManager With {.Context = New HubCallerContext(connectionId)}.Authenticate("studio", GaldeLio.Directory6.DirectoryShared.CreateMd5Hash(password)).Result
            If Not signIn.Success Then Return $"not signed in: {signIn.ErrorMessage}"
        End If
        Dim hub = New PlayoutManager With {.Context = New HubCallerContext(connectionId)}
        ' As the caller state a SignalR client sends with its call.
        If stateSaysAuthenticated Then hub.Clients.CallerState.IsAuthenticated = True
        Dim result = hub.StationGetOpenStations().Result
        Return $"{result.Success}|" & If(result.Success, String.Join(",", result.Result.Select(Function(s) s.StationName)), result.ErrorMessage)
    End Function

    ''' <summary>Whether the hub's current-time answer reads as a good one.</summary>
    Public Function CurrentTimeAnswerSucceeds() As Boolean
        Return New PlayoutManager With {.Context = New HubCallerContext("caller-time")}.GetCurrentTime().Result.Success
    End Function

    Public Function InsertMediaItem(positionIndex As Integer, mediaId As Integer, Optional logHourSequence As Integer = Hour) As String
        Dim result = New LogController().InsertMediaItem(1, logHourSequence, positionIndex, mediaId)
        Return $"{result.Result}|{result.ErrorMessage}"
    End Function

    Public Function ReadItemsMediaIds() As String
        Dim result = New LogController().ReadItems(1, Hour, Hour, LogItemAdditionalInfoEnum.None)
        Return String.Join(",", result.Result.Select(Function(i) i.MediaId))
    End Function

    ''' <summary>Sets the chain type of the hour's item with the media id, found by its log reference as Log/ReadItems gives it.</summary>
    Public Function SetChainTypeOfItem(mediaId As Integer, chainType As LogItemChainTypeEnum) As String
        Dim reference = New LogController().ReadItems(1, Hour, Hour, LogItemAdditionalInfoEnum.None).Result.Single(Function(i) i.MediaId = mediaId).Reference
        Dim result = New LogController().SetItemChainType(1, reference, chainType).GetAwaiter().GetResult()
        Return $"{result.Result}|{result.ErrorMessage}"
    End Function

    ''' <summary>The hour's items as "media id:chain type (as a number)", as Log/ReadItems reads them.</summary>
    Public Function ReadItemsChainTypes() As String
        Return String.Join(",", New LogController().ReadItems(1, Hour, Hour, LogItemAdditionalInfoEnum.None).Result.Select(Function(i) $"{i.MediaId}:{CInt(i.ChainType)}"))
    End Function

    Public Function SetChainTypeOfUnknownItem() As String
        Dim result = New LogController().SetItemChainType(1, 999, LogItemChainTypeEnum.Segue).GetAwaiter().GetResult()
        Return $"{result.Result}|{result.ErrorMessage}"
    End Function

    Public Function ChangeAndReadMode(stationId As Integer, mode As DbCoreShared.QaeModeEnum) As String
        Dim changed = New QaeController().ChangeMode(stationId, mode).GetAwaiter().GetResult()
        If Not changed.Result Then Return $"not changed: {changed.ErrorMessage}"
        Return New QaeController().GetMode(stationId).Result.ToString()
    End Function

    Public Function ReadMode(stationId As Integer) As String
        Dim result = New QaeController().GetMode(stationId)
        Return $"{result.Result}|{result.ErrorMessage}"
    End Function

End Class
