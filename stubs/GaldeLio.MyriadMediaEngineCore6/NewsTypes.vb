' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry):
' the media engine settings that part 009 (the news library) is handed by its callers.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaEngineSettings
    End Class

End Namespace

Namespace GaldeLio.MyriadCore6

    ''' <summary>The media item types the news library names, numbered as the item types (MyriadItemTypes) that MediaItem.ItemType holds.</summary>
    Public Enum MediaItemTypes
        Unknown = MyriadCore6.MyriadItemTypes.Unknown
        Advert = MyriadCore6.MyriadItemTypes.Advert
        Story = MyriadCore6.MyriadItemTypes.NewsStory
        ScriptMessage = MyriadCore6.MyriadItemTypes.ScriptMessage
        News_Audio = MyriadCore6.MyriadItemTypes.NewsAudio
        VoxPop = MyriadCore6.MyriadItemTypes.VoxPop
        Song = MyriadCore6.MyriadItemTypes.Song
        All = -1
    End Enum

End Namespace
