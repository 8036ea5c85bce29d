' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry): what part
' 005's remote playout pieces (ConnectionSr's PlayoutRemote pieces) pass to a playout's players and read
' back: how an item is loaded, which part of it plays, a list of items, the list players' hub contract,
' a player's state in summary, and the players'
' actions sent to the playout's hub by the hub member's name (answering what the playout answers).
Imports GaldeLio.Common6
Imports GaldeLio.SmoothStream6

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaPlayerBase
        ''' <summary>How an item is loaded into a player.</summary>
        Public Class ItemParams
            Public Property ActionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum
            Public Property LogReference As Integer
            Public Property StartPosition As TimeSpan
        End Class
    End Class

    Partial Public Class MediaPlayerState
        ''' <summary>Which part of an item a segment is.</summary>
        Public Enum SegmentTypeEnum
            Full = 0
            Intro = 1
            Outro = 2
            Custom = 3
        End Enum
    End Class

    ''' <summary>Items a list player plays one after another.</summary>
    Public Class MediaList
        Public Property Items As New List(Of MediaItem)
    End Class

    ''' <summary>What a remote client asks of a media engine's list players through a hub.</summary>
    Public Interface IRemoteMediaPlayerSr
        Function CueListAsync(playerReference As Integer, mediaList As MediaList, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)
        Function ListClearItemsAsync(playerReference As Integer) As Task(Of BooleanResult)
        Function PlayNextListItemAsync(playerReference As Integer, fadeOutPreviousDuration As TimeSpan) As Task(Of BooleanResult)
        Function SeekItemAsync(playerReference As Integer, newMediaItem As MediaItem, newPosition As TimeSpan, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)
    End Interface

    ''' <summary>A player's state in summary, as a remote client lists it.</summary>
    Public Class MediaPlayerSummaryState
        Public Property Reference As Integer
        Public Property Status As MediaPlayerState.StatusEnum
        Public Property MediaId As Integer
        Public Property PreviewMode As Boolean
        Public Property CurrentVolume As Single
        Public Property IsDucked As Boolean

        Public Sub ReadFromPlayer(player As MediaPlayerBase)
            If player Is Nothing Then Return
            Status = player.State.Status
            MediaId = player.MediaId
            PreviewMode = player.PreviewMode
            CurrentVolume = player.CurrentVolume
            IsDucked = player.IsDucked
            Dim remote = TryCast(player, Connections.MediaPlayerRemote)
            If remote IsNot Nothing Then Reference = remote.Reference
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6.Connections

    Partial Public Class MediaPlayerRemote

        Public Function CueItemAsync(item As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of Boolean)
            Return SendAsync("CueItemAsync", item, params)
        End Function

        Public Function PlayItemAsync(item As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of Boolean)
            Return SendAsync("PlayItemAsync", item, params)
        End Function

        Public Function CueItemSegmentAsync(item As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As MediaPlayerBase.ItemParams) As Task(Of Boolean)
            Return SendAsync("CueItemSegmentAsync", item, segment, segmentType, params)
        End Function

        Public Function PlayItemSegmentAsync(item As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As MediaPlayerBase.ItemParams) As Task(Of Boolean)
            Return SendAsync("PlayItemSegmentAsync", item, segment, segmentType, params)
        End Function

        Public Shadows Function FadeAsync(startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
            Return SendAsync("FadeAsync", startTime, duration, notifyVolume, changeReference)
        End Function

        Public Shadows Function FadeToAsync(startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
            Return SendAsync("FadeToAsync", startTime, duration, toVolume, changeReference)
        End Function

        Public Function AddOrUpdateVolumeChangeAsync(change As VolumeChange) As Task(Of Boolean)
            Return SendAsync("AddOrUpdateVolumeChangeAsync", change)
        End Function

        Public Function RemoveVolumeChangeAsync(changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
            Return SendAsync("RemoveVolumeChangeAsync", changeReference)
        End Function

        Public Async Function GetVolumeChangesAsync() As Task(Of List(Of VolumeChange))
            Return (Await InvokeAsync(Of ObjectResult(Of List(Of VolumeChange)))("GetVolumeChangesAsync"))?.Result
        End Function

        Public Function CueListAsync(list As MediaList, params As MediaPlayerBase.ItemParams) As Task(Of Boolean)
            Return SendAsync("CueListAsync", list, params)
        End Function

        Public Function SeekItemAsync(item As MediaItem, position As TimeSpan, params As MediaPlayerBase.ItemParams) As Task(Of Boolean)
            Return SendAsync("SeekItemAsync", item, position, params)
        End Function

        Public Function AddPositionNotificationAsync(position As AudioPlayer.PositionNotification) As Task(Of Boolean)
            Return SendAsync("AddPositionNotificationAsync", position)
        End Function

    End Class

End Namespace
