' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library, which no registry serves: the
' kinds of media image a client asks part 001's hub PlayoutManager for (MediaReadImage), plain data.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaImage
        Public Enum ImageTypeEnum
            Main = 0
            SmallThumbnail = 1
            LargeThumbnail = 2
        End Enum
    End Class

End Namespace
