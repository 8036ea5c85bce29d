' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library, which no registry serves: a media
' engine player as a hub's clients reach it (part 001's hub PlayoutManager keeps one per station and
' player), and the engine's instance id. Plain data.
Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR

    Public Class MediaPlayerHost(Of THub)
        Public ReadOnly Property StationId As Integer
        Public ReadOnly Property MediaPlayer As MediaPlayerBase
        Public Sub New(stationId As Integer, player As MediaPlayerBase)
            _StationId = stationId
            _MediaPlayer = player
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaEngine
        ''' <summary>This engine's instance (made with it).</summary>
        Public ReadOnly Property InstanceGuid As Guid = Guid.NewGuid
    End Class

End Namespace
