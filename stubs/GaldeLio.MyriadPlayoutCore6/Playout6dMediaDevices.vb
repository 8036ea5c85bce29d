' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: the player
' status under the name part 001's auto-restart reads it (MediaDevices.MediaPlayerBase.StatusType,
' compared with a player's MediaPlayerState.StatusEnum), holding the same value as that enum.
Namespace GaldeLio.MyriadPlayoutCore6.MediaDevices

    Public NotInheritable Class MediaPlayerBase

        Public Enum StatusType
            Playing = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum.Playing
        End Enum

    End Class

End Namespace
