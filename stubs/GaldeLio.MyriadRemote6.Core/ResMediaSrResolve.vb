' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' media contract's ResolveActualMediaToPlay overloads, which part 005's hub implements on the media
' engine's item. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IMediaSr
        Function ResolveActualMediaToPlay(item As GaldeLio.MyriadMediaEngineCore6.MediaItem) As ObjectResult(Of ResolveActualMediaToPlayResults)
        Function ResolveActualMediaToPlay(item As GaldeLio.MyriadMediaEngineCore6.MediaItem, validForDateTimeUtc As Date?) As ObjectResult(Of ResolveActualMediaToPlayResults)
        Function ResolveActualMediaToPlay(item As GaldeLio.MyriadMediaEngineCore6.MediaItem, validForDateTimeUtc As Date?, randomGeneratorSeed As Integer) As ObjectResult(Of ResolveActualMediaToPlayResults)
    End Interface

End Namespace
