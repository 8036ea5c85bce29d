' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (and the media engine hub base it carries
' here), which no registry serves: the media engine calls a remote client makes of a playout's hub (part
' 005's remote playout pieces make them through IPlayoutManager), and the hub base's answers from the
' caller's engine and players (part 001's hub PlayoutManager inherits them). No audio device is here: a
' player keeps its volume, ducking and preview mode and plays, pauses, cues again and fades as the engine
' stand-in does; loading an item or a list, seeking and position notices need the audio engine and answer so; a
' missing engine or player answers that it is missing.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR

    Partial Public Interface IEngineManager
        Inherits IRemoteMediaPlayerSr
        Function CueItemAsync(playerReference As Integer, newMediaItem As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)
        Function ReCueAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)
        Function PlayItemAsync(playerReference As Integer, newMediaItem As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)
        Function PlayAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)
        Function PauseAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)
        Function CueItemSegmentAsync(playerReference As Integer, newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)
        Function PlayItemSegmentAsync(playerReference As Integer, newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult)
        Function SeekPercentAsync(playerReference As Integer, seekPercentage As Double, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult)
        Function SetPlayersAreDucked(isDucked As Boolean, duckScaleFactor As Double) As Task(Of BooleanResult)
        Function SetPlayerIsDuckedAsync(playerReference As Integer, isDucked As Boolean, duckScaleFactor As Double) As Task(Of BooleanResult)
        Function SetCurrentVolumeAsync(playerReference As Integer, newVolume As Single) As Task(Of BooleanResult)
        Function GetVolumeChangesAsync(playerReference As Integer) As Task(Of ObjectResult(Of List(Of SmoothStream6.VolumeChange)))
        Function FadeAsync(playerReference As Integer, startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of BooleanResult)
        Function FadeToAsync(playerReference As Integer, startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of BooleanResult)
        Function AddPositionNotificationAsync(playerReference As Integer, position As SmoothStream6.AudioPlayer.PositionNotification) As Task(Of BooleanResult)
        Function RemovePositionNotificationAsync(playerReference As Integer, notifyReference As Long, userData As Long) As Task(Of BooleanResult)
        Function SetPreviewModeAsync(playerReference As Integer, newPreviewMode As Boolean) As Task(Of BooleanResult)
        Function CompleteActiveLoopAsync(playerReference As Integer, jumpToLoopEnd As Boolean) As Task(Of BooleanResult)
        Function GetMediaEngineInstanceGuid() As ObjectResult(Of Guid)
        Function GetNumberPlayers() As IntegerResult
        Function GetMediaEngineSettings() As ObjectResult(Of MediaEngineSettings)
        Function GetPlayersState() As ObjectResult(Of List(Of MediaPlayerSummaryState))
    End Interface

    Partial Public Class EngineManagerBase(Of T As Class)

        Private Const NoEngineText As String = "There is no media engine for this station."
        Private Const NoAudioText As String = "There is no audio engine here to do this."

        Private Shared Function NoPlayerText(playerReference As Integer) As String
            Return $"There is no player {playerReference}."
        End Function

        Private Shared Function NoAudio() As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        Private Shared Function Done(action As Action) As Task(Of Boolean)
            action()
            Return Task.FromResult(True)
        End Function

        ''' <summary>Does the action on the caller's player; answers that the player is missing, or what the action answers.</summary>
        Private Async Function PlayerActionAsync(playerReference As Integer, action As Func(Of MediaPlayerBase, Task(Of Boolean))) As Task(Of BooleanResult)
            Dim player = GetMyMediaPlayer(playerReference)
            If player Is Nothing Then Return New BooleanResult(False, NoPlayerText(playerReference))
            If Await action(player) Then Return New BooleanResult(True)
            Return New BooleanResult(False, NoAudioText)
        End Function

        Public Overridable Function CueListAsync(playerReference As Integer, mediaList As MediaList, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IRemoteMediaPlayerSr.CueListAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function ListClearItemsAsync(playerReference As Integer) As Task(Of BooleanResult) Implements IRemoteMediaPlayerSr.ListClearItemsAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function PlayNextListItemAsync(playerReference As Integer, fadeOutPreviousDuration As TimeSpan) As Task(Of BooleanResult) Implements IRemoteMediaPlayerSr.PlayNextListItemAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function SeekItemAsync(playerReference As Integer, newMediaItem As MediaItem, newPosition As TimeSpan, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IRemoteMediaPlayerSr.SeekItemAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function CueItemAsync(playerReference As Integer, newMediaItem As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IEngineManager.CueItemAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function ReCueAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IEngineManager.ReCueAsync
            Return PlayerActionAsync(playerReference, Function(p) p.ReCueAsync(actionSource))
        End Function

        Public Overridable Function PlayItemAsync(playerReference As Integer, newMediaItem As MediaItem, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IEngineManager.PlayItemAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function PlayAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IEngineManager.PlayAsync
            Return PlayerActionAsync(playerReference, Function(p) p.PlayAsync(actionSource))
        End Function

        Public Overridable Function PauseAsync(playerReference As Integer, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IEngineManager.PauseAsync
            Return PlayerActionAsync(playerReference, Function(p) p.PauseAsync(actionSource))
        End Function

        Public Overridable Function CueItemSegmentAsync(playerReference As Integer, newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IEngineManager.CueItemSegmentAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function PlayItemSegmentAsync(playerReference As Integer, newMediaItem As MediaItem, segment As MediaTiming, segmentType As MediaPlayerState.SegmentTypeEnum, params As MediaPlayerBase.ItemParams) As Task(Of BooleanResult) Implements IEngineManager.PlayItemSegmentAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function SeekPercentAsync(playerReference As Integer, seekPercentage As Double, actionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IEngineManager.SeekPercentAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function SetPlayersAreDucked(isDucked As Boolean, duckScaleFactor As Double) As Task(Of BooleanResult) Implements IEngineManager.SetPlayersAreDucked
            Dim engine = GetMyMediaEngine()
            If engine Is Nothing Then Return Task.FromResult(New BooleanResult(False, NoEngineText))
            For Each player In engine.MediaPlayers.Players.Values
                player.IsDucked = isDucked
            Next
            Return Task.FromResult(New BooleanResult(True))
        End Function

        Public Overridable Function SetPlayerIsDuckedAsync(playerReference As Integer, isDucked As Boolean, duckScaleFactor As Double) As Task(Of BooleanResult) Implements IEngineManager.SetPlayerIsDuckedAsync
            Return PlayerActionAsync(playerReference, Function(p) Done(Sub() p.IsDucked = isDucked))
        End Function

        Public Overridable Function SetCurrentVolumeAsync(playerReference As Integer, newVolume As Single) As Task(Of BooleanResult) Implements IEngineManager.SetCurrentVolumeAsync
            Return PlayerActionAsync(playerReference, Function(p) Done(Sub() p.CurrentVolume = newVolume))
        End Function

        Public Overridable Function GetVolumeChangesAsync(playerReference As Integer) As Task(Of ObjectResult(Of List(Of SmoothStream6.VolumeChange))) Implements IEngineManager.GetVolumeChangesAsync
            Dim player = GetMyMediaPlayer(playerReference)
            If player Is Nothing Then Return Task.FromResult(New ObjectResult(Of List(Of SmoothStream6.VolumeChange))(Nothing, NoPlayerText(playerReference)))
            Return Task.FromResult(New ObjectResult(Of List(Of SmoothStream6.VolumeChange))(New List(Of SmoothStream6.VolumeChange)))
        End Function

        Public Overridable Function FadeAsync(playerReference As Integer, startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of BooleanResult) Implements IEngineManager.FadeAsync
            Return PlayerActionAsync(playerReference, Function(p) p.FadeAsync(startTime, duration, notifyVolume, changeReference))
        End Function

        Public Overridable Function FadeToAsync(playerReference As Integer, startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of BooleanResult) Implements IEngineManager.FadeToAsync
            Return PlayerActionAsync(playerReference, Function(p) p.FadeToAsync(startTime, duration, toVolume, changeReference))
        End Function

        Public Overridable Function AddPositionNotificationAsync(playerReference As Integer, position As SmoothStream6.AudioPlayer.PositionNotification) As Task(Of BooleanResult) Implements IEngineManager.AddPositionNotificationAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function RemovePositionNotificationAsync(playerReference As Integer, notifyReference As Long, userData As Long) As Task(Of BooleanResult) Implements IEngineManager.RemovePositionNotificationAsync
            Return PlayerActionAsync(playerReference, Function(p) NoAudio())
        End Function

        Public Overridable Function SetPreviewModeAsync(playerReference As Integer, newPreviewMode As Boolean) As Task(Of BooleanResult) Implements IEngineManager.SetPreviewModeAsync
            Return PlayerActionAsync(playerReference, Function(p) Done(Sub() p.PreviewMode = newPreviewMode))
        End Function

        Public Overridable Function CompleteActiveLoopAsync(playerReference As Integer, jumpToLoopEnd As Boolean) As Task(Of BooleanResult) Implements IEngineManager.CompleteActiveLoopAsync
            Return PlayerActionAsync(playerReference, Function(p) p.CompleteActiveLoopAsync(jumpToLoopEnd))
        End Function

        Public Overridable Function GetMediaEngineInstanceGuid() As ObjectResult(Of Guid) Implements IEngineManager.GetMediaEngineInstanceGuid
            Dim engine = GetMyMediaEngine()
            If engine Is Nothing Then Return New ObjectResult(Of Guid)(Guid.Empty, NoEngineText)
            Return New ObjectResult(Of Guid)(engine.InstanceGuid)
        End Function

        Public Overridable Function GetNumberPlayers() As IntegerResult Implements IEngineManager.GetNumberPlayers
            Dim engine = GetMyMediaEngine()
            If engine Is Nothing Then Return New IntegerResult(0, NoEngineText)
            Return New IntegerResult(engine.MediaPlayers.Players.Count)
        End Function

        Public Overridable Function GetMediaEngineSettings() As ObjectResult(Of MediaEngineSettings) Implements IEngineManager.GetMediaEngineSettings
            Dim engine = GetMyMediaEngine()
            If engine Is Nothing Then Return New ObjectResult(Of MediaEngineSettings)(Nothing, NoEngineText)
            Return New ObjectResult(Of MediaEngineSettings)(engine.Settings)
        End Function

        Public Overridable Function GetPlayersState() As ObjectResult(Of List(Of MediaPlayerSummaryState)) Implements IEngineManager.GetPlayersState
            Dim engine = GetMyMediaEngine()
            If engine Is Nothing Then Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(Nothing, NoEngineText)
            Dim states As New List(Of MediaPlayerSummaryState)
            For Each entry In engine.MediaPlayers.Players
                Dim state As New MediaPlayerSummaryState
                state.ReadFromPlayer(entry.Value)
                state.Reference = entry.Key
                states.Add(state)
            Next
            Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(states)
        End Function

    End Class

End Namespace
