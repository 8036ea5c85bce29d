' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library, which no registry serves: what part
' 001's PLAYERS commands (Processor.PlayersCommands) ask of the media engine's players: free players counted and
' found, volume, fades, mute and ducking (kept as the players' state). No sound device is here, so an
' engine has no players unless they are added.
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaPlayerState
        ''' <summary>Why a player's volume changes.</summary>
        Public Enum VolumeChangeReasonEnum
            None = 0
            FadeOut = 1
            FadeIn = 2
            Duck = 3
        End Enum
    End Class

    Partial Public Class MediaPlayers

        ''' <summary>How many players are in the status.</summary>
        Public Function GetAvailablePlayerCount(status As MediaPlayerState.StatusEnum) As Integer
            Return Players.Values.Where(Function(p) p.State.Status = status).Count()
        End Function

        ''' <summary>The first empty player not in preview mode; Nothing when none is free.</summary>
        Public Function GetAvailablePlayer(contentType As MediaContentTypesEnum) As MediaPlayerBase
            Return Players.Values.FirstOrDefault(Function(p) p.State.Status = MediaPlayerState.StatusEnum.Empty AndAlso Not p.PreviewMode)
        End Function

        ''' <summary>The player a list player plays the item in; no list players run here, so none.</summary>
        Public Function GetActualPlayerFromListPlayersByMediaId(mediaId As Integer, stationId As Integer) As MediaPlayerBase
            Return Nothing
        End Function

    End Class

    Partial Public Class MediaPlayerBase

        Public Property CurrentVolume As Single = 100
        Public Property IsOutputMuted As Boolean
        Public Property IsDucked As Boolean

        ''' <summary>Fades a playing item out and closes the player; False when nothing plays.</summary>
        Public Async Function FadeAsync(position As TimeSpan, duration As TimeSpan, targetVolume As Single, reason As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
            If Not State.IsPlaying Then Return False
            CurrentVolume = 0
            Return Await CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)
        End Function

        ''' <summary>Fades a playing item to the volume; False when nothing plays.</summary>
        Public Function FadeToAsync(position As TimeSpan, duration As TimeSpan, volumePercent As Single, reason As MediaPlayerState.VolumeChangeReasonEnum) As Task(Of Boolean)
            If Not State.IsPlaying Then Return Task.FromResult(False)
            CurrentVolume = volumePercent
            Return Task.FromResult(True)
        End Function

        Public Function MuteOutputAsync(fadeDuration As TimeSpan) As Task
            IsOutputMuted = True
            Return Task.CompletedTask
        End Function

        Public Function UnMuteOutputAsync(fadeDuration As TimeSpan) As Task
            IsOutputMuted = False
            Return Task.CompletedTask
        End Function

    End Class

    Partial Public Class MediaEngine

        Public Property PlayersAreDucked As Boolean
        Public Property DuckedToPercent As Double

        ''' <summary>Ducks (or restores) every player of the engine.</summary>
        Public Sub SetPlayersDucked(isDucked As Boolean, duckedToPercent As Double)
            PlayersAreDucked = isDucked
            Me.DuckedToPercent = duckedToPercent
            For Each player In MediaPlayers.Players.Values
                player.IsDucked = isDucked
            Next
        End Sub

    End Class

End Namespace
