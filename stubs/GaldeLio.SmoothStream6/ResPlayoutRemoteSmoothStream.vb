' Stand-in for the maker's GaldeLio.SmoothStream6 library (not served by any registry): the plain data part
' 005's remote playout pieces pass to a playout's players: a volume change and a position to be told of.
Namespace GaldeLio.SmoothStream6

    ''' <summary>A change of a player's volume at a position.</summary>
    Public Class VolumeChange
        Public Property Reference As Integer
        Public Property Position As TimeSpan
        Public Property Duration As TimeSpan
        Public Property Volume As Single
    End Class

    Partial Public Class AudioPlayer
        ''' <summary>A position a player tells of when it reaches it.</summary>
        Public Class PositionNotification
            Public Property NotifyReference As Long
            Public Property UserData As Long
            Public Property Position As TimeSpan
        End Class
    End Class

End Namespace
