' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the player
' volumes of a station database's settings as a playout tells them to a remote client (part 005's remote
' playout pieces fall back to the ducked volume). Plain data.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class DatabaseSettings
        Public Property PlayerVolumes As New PlayerVolumesSettings
    End Class

End Namespace
