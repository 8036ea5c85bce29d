' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry): the
' small thumbnail of a media image, whose location the remote edit server (part 005) trims to a
' file name. Plain data.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaImage
        Public Property SmallThumbnailLocation As String
    End Class

End Namespace
