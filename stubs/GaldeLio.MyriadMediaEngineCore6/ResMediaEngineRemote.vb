' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry): the
' player event data a playout's media engine reports, as the remote edit server (part 005) passes it
' on. Plain data.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaPlayerState
        Public Class PlayerEventArgs
            Inherits EventArgs
        End Class
    End Class

    Partial Public Class ItemCuedEventArgs
        Inherits EventArgs
    End Class

    Partial Public Class PositionLevelChangedEventArgs
        Inherits EventArgs
    End Class

End Namespace
