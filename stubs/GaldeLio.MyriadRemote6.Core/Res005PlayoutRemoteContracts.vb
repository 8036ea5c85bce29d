' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the hub
' contract members that part 005's remote playout pieces PlayoutRemote .QaeItemsAndAiVoiceLinkScript and .QuickPlayAndActiveLoop implement, with the
' signatures they implement them with. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IMediaSr
        Function GetActiveLoopAsync(playerReference As Integer) As Task(Of ObjectResult(Of MediaLoopTiming))
        Function QuickPlayMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult)
        Function QuickCueMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IVoiceTracksSr
        Function GenerateAiVoiceLinkScript(stationId As Integer, logItem As LogItem, item As AiVoiceLinkItem, useExistingScript As Boolean, populatePlaceholders As Boolean, reason As MyriadLog.GenerateAiVoiceLinkScriptReason) As Task(Of GenerateAiVoiceLinkScriptResult)
    End Interface

End Namespace
