' Generates AI voice-link media for a log item on a station's playout log and records the outcome
' on the caller's connection. The caller's station must have the schedule AI TTS feature enabled.
' A negative station id is then replaced with the connection's own station. The work is handed to
' that station's playout log, whose result is logged and returned unchanged.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.ModGeneral
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR


Partial Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

    Public Async Function GenerateAiVoiceLinkMedia(stationId As Integer, logItem As LogItem, item As AiVoiceLinkItem, progress As ProgressClass) As Task(Of ObjectResult(Of MediaItem))
        DebugOutput(Enter, "stationId" & stationId, "GenerateAiVoiceLinkMedia")
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' The feature gate checks connection.StationId, not the stationId argument, so it
            ' applies to the caller's own station even when another station's log is the target.
            If Not Await connection.MyriadDatabase.IsStationFeatureEnabledAsync(connection.StationId, EnablerCodeFeaturesFlags.ScheduleAI_TTS) Then
                DebugOutput(Enter,"Does not have Schedule AI Voice Link feature")
                Return New ObjectResult(Of MediaItem) With {.FailMessage = My.Resources.PlayoutStringResources.ThisStationIsNotEnabledForAIVoiceLinksText}
            End If

            ' A negative id selects the connection's station; for example, -1 becomes
            ' connection.StationId, while 0 and above are used as given.
            If stationId < 0 Then stationId = connection.StationId
            Dim result = Await GetPlayoutLog(stationId).GenerateAiVoiceLinkMediaAsync(logItem, item, Nothing)
            ' Log it
            connection.AddToLog($"Generated AI Voicelink: {result?.Result?.MediaId} {If(result?.Result Is Nothing, CType(Nothing, TimeSpan?), ModGeneral.RoundDownToSecond(result.Result.TotalLength))}", AppLogItemStruct.SourceTypeEnum.Engine)
            Return result
        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of MediaItem)(ex)
        Finally
            ' The Leave line shows the stationId after any substitution, which can differ from the
            ' value logged on entry.
            DebugOutput(Leave, $"stationId{stationId}", "GenerateAiVoiceLinkMedia")
        End Try
    End Function

End Class
