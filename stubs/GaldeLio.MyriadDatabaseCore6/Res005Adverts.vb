' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' adverts storage part 005's hub reads. The adverts are the media store's items that have advert lines
' (written through WriteAdvertLinesAsync, Res005MediaCatalog.vb) for every station or for the station
' asked for; bookings come from a traffic system, which is not here.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6.Adverts

    Partial Public Class Advert
        ''' <summary>The advert's media item, when it was read with it.</summary>
        Public Property MediaItem As MediaItem
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class AdvertsStorage

        ''' <summary>The media store of the database whose adverts these are.</summary>
        Friend Property Media As MyriadMedia

        ''' <summary>The ids of the items with lines for every station or for the station (all stations for Nothing or -1).</summary>
        Private Function AdvertMediaIds(stationId As Integer?) As List(Of Integer)
            SyncLock _Lines
                Return _Lines.Where(Function(l) stationId.GetValueOrDefault(-1) < 0 OrElse Not l.StationId.HasValue OrElse l.StationId.Value = stationId.Value).
                    Select(Function(l) l.MediaId).Distinct.Where(Function(id) Media?.ReadItem(id, True) IsNot Nothing).OrderBy(Function(id) id).ToList
            End SyncLock
        End Function

        Private Function NewAdvert(mediaId As Integer, stationId As Integer?, readMediaItem As Boolean) As Adverts.Advert
            Return New Adverts.Advert With {.MediaId = mediaId, .StationId = stationId, .MediaItem = If(readMediaItem, Media.ReadItem(mediaId, True), Nothing)}
        End Function

        ''' <summary>The item as an advert of the station (Nothing when it is none).</summary>
        Public Function ReadAdvertAsync(mediaId As Integer, stationId As Integer?, readMediaItem As Boolean, silentMode As Boolean) As Task(Of Adverts.Advert)
            Return Task.FromResult(If(AdvertMediaIds(stationId).Contains(mediaId), NewAdvert(mediaId, stationId, readMediaItem), Nothing))
        End Function

        Public Function ReadAdvertsAsync(params As Adverts.ReadAdvertsParams, silentMode As Boolean) As Task(Of List(Of Adverts.Advert))
            Return Task.FromResult(AdvertMediaIds(params?.StationId).Select(Function(id) NewAdvert(id, params?.StationId, False)).ToList)
        End Function

    End Class

    Partial Public Class MyriadDatabase
        ''' <summary>The database's adverts (those of every instance opened on its name), read from its media store.</summary>
        Public ReadOnly Property AdvertsStorage As AdvertsStorage
            Get
                StationData.Adverts.Media = Media
                Return StationData.Adverts
            End Get
        End Property
    End Class

End Namespace
