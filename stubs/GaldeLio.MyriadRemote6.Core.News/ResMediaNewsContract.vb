' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the news
' contract members that part 005's media and AI voice-track pieces (ConnectionSr) implement, with the
' signatures they implement them with. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadRemote6.Core.News

    Partial Public Interface INewsSr
        Function GetAvailableVoices(stationId As Integer, settings As StationSettings.AiVoiceLinkSettingsClass, forceRefresh As Boolean) As Task(Of ObjectResult(Of List(Of VoicesByLocale)))
    End Interface

End Namespace
