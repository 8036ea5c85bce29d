' The daemon's own web service host (its file is not in the repository; the Application pieces
' call it as Connections.WebServiceHost): it serves the engine's Web API controllers and SignalR
' hub over OWIN at http://+:9180/BrMyriadPlayoutEngine/v6/ (the address other parts call), and
' tells connected clients of stations opening and closing.
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports Microsoft.Owin.Hosting

Namespace Connections

    Public Class WebServiceHost

        Public Const ServicePort As Integer = 9180

        Private _WebApp As IDisposable

        Public ReadOnly Property PlayoutSettings As PlayoutSettings
        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property MediaEngine As MediaEngine
        Public ReadOnly Property SmartInfoEngine As Object
        Public Property StationId As Integer
        Public Property CurrentUser As MyriadUser
        Public Property Qae As Object
        Public ReadOnly Property ListenUrl As String = ""

        Public Sub New(settings As PlayoutSettings, database As MyriadDatabase, engine As MediaEngine, smartInfoEngine As Object)
            Me.New(settings, database, engine, 0, smartInfoEngine)
        End Sub

        Public Sub New(settings As PlayoutSettings, database As MyriadDatabase, engine As MediaEngine, stationId As Integer, smartInfoEngine As Object)
            _PlayoutSettings = settings
            _MyriadDatabase = database
            _MediaEngine = engine
            Me.StationId = stationId
            _SmartInfoEngine = smartInfoEngine
        End Sub

        ''' <summary>The base address served: http://+:9180/BrMyriadPlayoutEngine/v6/, with the engine reference after v6 when it is not 0.</summary>
        Public Shared Function GetListenUrl(engineReference As Integer?) As String
            Dim suffix = If(engineReference.GetValueOrDefault > 0, engineReference.Value.ToString, "")
            Return $"http://+:{ServicePort}/BrMyriadPlayoutEngine/v6{suffix}/"
        End Function

        ''' <summary>Starts serving; False (reported, not thrown) when the address cannot be served.</summary>
        Public Function StartupListenerAsync(engineReference As Integer?, silentMode As Boolean) As Task(Of Boolean)
            ShutdownListeners()
            _ListenUrl = GetListenUrl(engineReference)
            Try
                _WebApp = WebApp.Start(Of StartupWebApp)(_ListenUrl)
                Return Task.FromResult(True)
            Catch ex As Exception
                ___BRDebug.ReportError(Nothing, $"starting the web service host on {_ListenUrl}", ex, silentMode, False)
                Return Task.FromResult(False)
            End Try
        End Function

        ''' <summary>The players of each station's media engine that clients may reach, by (station, player reference).</summary>
        Public ReadOnly Property MediaPlayerHostCache As New Dictionary(Of Tuple(Of Integer, Integer), MediaPlayerHost(Of SignalR.PlayoutManager))

        ''' <summary>What the host last told its clients, newest last (station opened/closed, players changed).</summary>
        Public ReadOnly Property SentNotifications As New Concurrent.ConcurrentQueue(Of String)

        ''' <summary>Replaces the cached players of a station (-1: every station) with those of the engine.</summary>
        Public Sub UpdateMediaEngineHostCache(stationId As Integer, engine As MediaEngine)
            For Each key In MediaPlayerHostCache.Keys.Where(Function(k) stationId = -1 OrElse k.Item1 = stationId).ToList
                MediaPlayerHostCache.Remove(key)
            Next
            If engine Is Nothing Then Return
            For Each player In engine.MediaPlayers.Players
                MediaPlayerHostCache(Tuple.Create(stationId, player.Key)) = New MediaPlayerHost(Of SignalR.PlayoutManager)(stationId, player.Value)
            Next
        End Sub

        Public Sub SendMediaPlayersConfigurationUpdated(stationId As Integer)
            SentNotifications.Enqueue($"MediaPlayersConfigurationUpdated:{stationId}")
        End Sub

        Public Sub SendStationOpened(station As StationInfo)
            SentNotifications.Enqueue($"StationOpened:{station?.StationId}")
        End Sub

        Public Sub SendStationClosed(stationId As Integer)
            SentNotifications.Enqueue($"StationClosed:{stationId}")
        End Sub

        Public Sub ShutdownListeners()
            _WebApp?.Dispose()
            _WebApp = Nothing
        End Sub

    End Class

End Namespace
