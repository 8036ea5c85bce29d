Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Serverd
Imports Xunit

''' <summary>
''' Part 005's station, OCP and remote playout hub members as a signed-in session calls them, through the hub made per
''' call as SignalR makes it, in an application domain of its own (the program's Application is WPF).
''' </summary>
Public Class Part005StationTests
    Implements IDisposable

    Private ReadOnly _Domain As AppDomain
    Private ReadOnly _Host As Part005StationHost

    Public Sub New()
        _Domain = AppDomain.CreateDomain("part005-station-" & Guid.NewGuid.ToString("N"), Nothing,
                                         New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        _Host = DirectCast(_Domain.CreateInstanceAndUnwrap(GetType(Part005StationHost).Assembly.FullName, GetType(Part005StationHost).FullName), Part005StationHost)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Domain)
    End Sub

    <Fact>
    Public Sub OpeningAStationWithoutAnEnablerCodeIsRefused()
        Dim answer = _Host.OpenStation("session-1", 1)

        Assert.StartsWith("False ", answer)
        Assert.Contains("enabler code", answer)
        Assert.Equal(-1, _Host.SessionStationId("session-1"))
    End Sub

    <Fact>
    Public Sub AStationAttributeWrittenIsReadBack()
        _Host.GiveOpenStation("session-1", 1)

        Assert.Equal("True ", _Host.WriteAttribute("session-1", 1, 3, "Rock"))
        Assert.Equal("1/3 Rock", _Host.ReadAttributes("session-1", 1))
    End Sub

    <Fact>
    Public Sub APlayerActionWithNoPlayoutOpenedIsRefused()
        Assert.Equal("False Connection to playout location has not been opened", _Host.PlayPlayer("session-1", 1))
    End Sub

End Class

''' <summary>Part005Host's program with a signed-in session, made in the test's own domain.</summary>
Public Class Part005StationHost
    Inherits Part005Host

    ''' <summary>
    ''' A hub for the caller's connection, with the presenter signed in through the hub's login.
    ''' </summary>
    Private Function HubFor(connectionId As String) As ConnectionSr
        Dim hub As New ConnectionSr With {.Context = New Microsoft.AspNet.SignalR.Hubs.HubCallerContext(connectionId)}
        If Not RemoteEditEngine.Current.GetActiveConnectionsBySessionId(connectionId).Any() Then
            hub.OnConnected().Wait()
            Login(connectionId, "presenter", "on air")
            Dim connection = RemoteConnectionManager.GetFromSessionId(connectionId)
            ' Then the session opens the playout database, as the server instance's OpenDatabase does for the clients.
            connection.MyriadDatabase = New MyriadDatabase(_App.SharedSettings.FileLocations, "MyriadPlayout", connection.MyriadUser, True)
            connection.MyriadDatabase.OpenDatabaseAsync(connectionId).Wait()
        End If
        Return hub
    End Function

    Public Function OpenStation(connectionId As String, stationId As Integer) As String
        Dim result = HubFor(connectionId).OpenStation(stationId).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    Public Function SessionStationId(connectionId As String) As Integer
        Return RemoteConnectionManager.GetFromSessionId(connectionId).StationId
    End Function

    ''' <summary>
    ''' Gives the session its open station as OpenStation does once the station enabler check has
    ''' passed for a code with remote administration (the check itself is not made to pass).
    ''' </summary>
    Public Sub GiveOpenStation(connectionId As String, stationId As Integer)
        HubFor(connectionId)
        With RemoteConnectionManager.GetFromSessionId(connectionId)
            ' The station is one of the database's.
            .MyriadDatabase.WriteStationInfo(New StationInfo With {.StationId = stationId, .StationName = "Test FM"})
            .StationId = stationId
            .CanRemoteAdminister = True
            .MyriadUser.MyriadPermissions.General.CanEditStationAttributes = True
        End With
    End Sub

    Public Function WriteAttribute(connectionId As String, stationId As Integer, number As Integer, description As String) As String
        Dim attribute As New StationAttribute With {.ItemType = MediaItemTypes.Song, .AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category,
                                                    .AttributeNumber = number, .Description = description}
        Dim result = HubFor(connectionId).WriteAllStationAttributes(stationId, New List(Of StationAttribute) From {attribute}, Date.UtcNow).Result
        Return $"{result.Result} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>Plays a player of the station's playout through the hub, as a remote client does.</summary>
    Public Function PlayPlayer(connectionId As String, playerReference As Integer) As String
        Dim result = HubFor(connectionId).PlayAsync(playerReference, MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User).Result
        Return $"{result.Success} {result.FailOrExceptionMessage}"
    End Function

    ''' <summary>The station's attributes as "station/number description" lines.</summary>
    Public Function ReadAttributes(connectionId As String, stationId As Integer) As String
        Dim result = HubFor(connectionId).ReadStationAttributesAsync(stationId, Nothing, Nothing).Result
        If Not result.Success Then Return result.FailOrExceptionMessage
        Return String.Join(vbLf, result.Result.Select(Function(a) $"{a.StationId}/{a.AttributeNumber} {a.Description}"))
    End Function

End Class
