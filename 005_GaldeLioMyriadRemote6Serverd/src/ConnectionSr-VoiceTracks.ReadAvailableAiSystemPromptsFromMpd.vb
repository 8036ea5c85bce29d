' Returns the AI system prompts available for a culture by querying the database attached to the
' caller's remote connection, after stamping that connection as active. A blank culture falls back
' to the server's current culture. Exceptions are reported and returned as failed results.
#If NOTUSINGEF = False Then
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPublicData.Core
Imports GaldeLio.MyriadPublicData.Core.Contribution
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, ITasksSr, IVoiceTracksSr, ISecuritySr, IConnectionSr, IDirectorySr, IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr

    Public Async Function ReadAvailableAiSystemPromptsFromMpd(cultureCode As String ) As Task(Of ObjectResult(Of List(Of MPDSystemPrompt))) Implements IVoiceTracksSr.ReadAvailableAiSystemPromptsFromMpd
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "cultureCode " & cultureCode, "ReadAvailableAiSystemPromptsFromMpd", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-VoiceTracks.vb", 449)

        ' This runs before the Try, so Nothing, empty or whitespace input becomes the server's
        ' culture name, for example en-GB, before any lookup.
        If String.IsNullOrWhiteSpace(cultureCode) Then cultureCode = System.Globalization.CultureInfo.CurrentCulture.Name

        Try

            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            ' A fresh wrapper is built on each call over the connection's database; no wrapper
            ' instance is kept between calls.
            Dim pd As New MyriadDatabaseCore6.MyriadPublicData(remoteConnection.MyriadDatabase)
            Dim result = Await pd.ReadAvailableAiSystemPromptsAsync(cultureCode)

            ' The data layer's result is passed through unchanged, including any fail message it
            ' sets.
            Return result

        Catch ex As Exception
            ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of MPDSystemPrompt))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "ReadAvailableAiSystemPromptsFromMpd", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-VoiceTracks.vb", 467)
        End Try
    End Function

End Class
#End If
