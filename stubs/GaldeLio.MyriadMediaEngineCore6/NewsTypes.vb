' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry):
' the media engine settings that part 009 (the news library) is handed by its callers.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaEngineSettings
    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6

    Public Enum MediaItemTypes
        Unknown = 0
        Story = 1
        ScriptMessage = 2
        News_Audio = 3
        VoxPop
        Song
    End Enum

End Namespace
