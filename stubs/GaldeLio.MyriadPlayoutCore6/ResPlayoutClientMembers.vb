' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): what
' the remote edit server (part 005) asks of its playout manager client and favourites when a
' session opens or closes. The client never connects, so it is never the on-air controller and
' used no features; the favourites hold nothing to release.
Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Partial Public Class PlayoutManagerClient

        ''' <summary>Whether QAE events are asked for when the connection opens.</summary>
        Public Property RequestQaeEvents As Boolean
        ''' <summary>Whether split-player events are asked for when the connection opens.</summary>
        Public Property RequestSplitPlayerEvents As Boolean
        Public ReadOnly Property IsOnAirController As Boolean

        ''' <summary>Adds the features this client used to the metrics properties: none.</summary>
        Public Sub AddFeaturesUseStatistics(properties As Dictionary(Of String, String))
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class FavouritesModel
        ''' <summary>Nothing is held open, so there is nothing to release.</summary>
        Public Sub Dispose()
        End Sub
    End Class

End Namespace
