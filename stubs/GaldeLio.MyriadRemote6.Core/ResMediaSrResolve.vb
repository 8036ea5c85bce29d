' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' media contract's ResolveActualMediaToPlay overloads, which part 005's hub implements on the media
' engine's item. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IMediaSr
    End Interface

End Namespace
