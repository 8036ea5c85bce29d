' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' adverts storage part 005's hub reads (moved here from Res005CoreStart.vb unchanged).
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>The adverts the database holds (bookings come from a traffic system; none are stored here).</summary>
    Public Class AdvertsStorage
        Public Function ReadAdvertAsync(mediaId As Integer, stationId As Integer?, readMediaItem As Boolean, silentMode As Boolean) As Task(Of Adverts.Advert)
            Return Task.FromResult(Of Adverts.Advert)(Nothing)
        End Function

        Public Function ReadAdvertsAsync(params As Adverts.ReadAdvertsParams, silentMode As Boolean) As Task(Of List(Of Adverts.Advert))
            Return Task.FromResult(New List(Of Adverts.Advert))
        End Function
    End Class

    Partial Public Class MyriadDatabase
        ''' <summary>The database's adverts (those of every instance opened on its name).</summary>
        Public ReadOnly Property AdvertsStorage As AdvertsStorage
            Get
                Return StationData.Adverts
            End Get
        End Property
    End Class

End Namespace
