' Lists the AI voices available for voice links on a station, and declares the hub's base type and
' the service interfaces this partial class implements. The call resolves the caller's connection
' and defaults the station. It checks that AI voice links are enabled, obtains a generator from a
' factory using the settings the client supplies, and returns that generator's voice list
' unchanged.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
  Inherits Microsoft.AspNet.SignalR.Hub(Of GaldeLio.MyriadRemote6.Core.ICallbackSr)
  Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr, GaldeLio.MyriadPlayoutCore6.ICredentialsSr, GaldeLio.MyriadRemote6.Core.IDatabaseSr, GaldeLio.MyriadRemote6.Core.IFavouritesSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, GaldeLio.MyriadNewsDatabaseCore6.INewsSr6, GaldeLio.MyriadRemote6.Core.IOcpSr, GaldeLio.MyriadRemote6.Core.IPlayHistorySr, GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, GaldeLio.MyriadRemote6.Core.IReportsSr, GaldeLio.MyriadRemote6.Core.IAnalysisSr, GaldeLio.MyriadRemote6.Core.ISessionSr, GaldeLio.MyriadPlayoutCore6.IStationSr, GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr, GaldeLio.MyriadRemote6.Core.IConnectionSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr, GaldeLio.MyriadRemote6.Core.IImporterGroupsSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr, GaldeLio.MyriadRemote6.Core.ISecuritySr


#Region "Voice Tracks"

  ''' <summary>
  ''' The result groups voices by locale. The settings argument comes from the client, so voices can
  ''' be listed for settings that have not been saved yet.
  ''' </summary>
  Public Async Function GetAvailableVoices(stationId As Integer, settings As StationSettings.AiVoiceLinkSettingsClass, forceRefresh As Boolean) As Task(Of ObjectResult(Of List(Of VoicesByLocale))) Implements MyriadRemote6.Core.News.INewsSr.GetAvailableVoices
    Using connStruct As New DebugFunc("stationId" & stationId)
      Try
        Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
        remoteConnection.UpdateMessageReceivedDate()
        ' A negative stationId selects the connection's current station, for example -1 becomes
        ' remoteConnection.StationId.
        If stationId < 0 Then stationId = remoteConnection.StationId

        If Not Await remoteConnection.MyriadDatabase.IsStationFeatureEnabledAsync(remoteConnection.StationId, Stations.EnablerCodeFeaturesFlags.ScheduleAiVoiceLink) Then
          connStruct.AppendData("Does not have Schedule AI Voice Link feature")
          Return New ObjectResult(Of List(Of VoicesByLocale)) With {.FailMessage = PlayoutStringResources.ThisStationIsNotEnabledForAIVoiceLinksText}
        Else
          ' The generator is built from the passed settings together with the resolved station id.
          Dim voiceLinkGenerator = AiVoiceLinkGeneratorFactory.GetVoiceLinkGenerator(remoteConnection.MyriadDatabase, stationId, settings)
          If voiceLinkGenerator Is Nothing Then
            connStruct.ExitData("No voice link generator created")
            ' This constructor takes the fail message first and the value second, the reverse
            ' order from the (Nothing, message) results elsewhere.
            Return New ObjectResult(Of List(Of VoicesByLocale))(PlayoutStringResources.VoiceLinkProviderNotConfiguredText, Nothing)
          End If
          ' forceRefresh, the database name and the station id are passed straight through. Any
          ' failure inside the generator lands in the Catch below.
          Return Await voiceLinkGenerator.GetAvailableVoicesAsync(forceRefresh, remoteConnection.MyriadDatabase.DatabaseName, stationId)
        End If

      Catch ex As Exception
        ' Exceptions are reported and then returned wrapped in the result, so the client always
        ' receives an ObjectResult.
        ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
        Return New ObjectResult(Of List(Of VoicesByLocale))(ex)
      End Try
    End Using
  End Function

#End Region

End Class
