' Stand-in for the maker's GaldeLio.MyriadCore6 library, which no registry serves: why a station's
' now-playing information is sent again (part 001's hub PlayoutManager), plain data.
Namespace GaldeLio.MyriadCore6.NowPlaying

    Public Enum UpdateReasonEnum
        Unknown = 0
        ItemChanged = 1
        ShowInformationChanged = 2
    End Enum

End Namespace
