' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry):
' the media engine settings that part 009 (the news library) is handed by its callers.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaEngineSettings
    End Class

End Namespace
