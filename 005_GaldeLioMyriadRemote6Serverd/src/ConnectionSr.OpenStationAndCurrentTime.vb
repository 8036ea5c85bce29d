' Attaches the calling SignalR client to a station and returns a BooleanResult explaining any
' refusal. The checks run in order: an open database, which is opened by default when missing; a
' non-negative station id; user permission for that database and station; and a station enabler
' code that exists, has not expired and licenses this client's software type. Only after all pass
' is the client's station set, the research engine started when Schedule Plus is licensed, and
' enabled features pushed. A station topic is registered with Azure messaging when a provider
' exists. ApplicationGetCurrentTime pairs the playout's clock with this server's clock.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
  Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
  Implements IVoiceTracksSr, MyriadPlayoutCore6.ICredentialsSr, MyriadRemote6.Core.IDatabaseSr, IFavouritesSr,
    Core.News.INewsSr, MyriadNewsDatabaseCore6.INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager,
    IReportsSr, IAnalysisSr, ISessionSr, MyriadPlayoutCore6.IStationSr, Core.MyriadTasks.ITasksSr,
    IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr,
    MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr,
    MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr

  ' This file contains the following classes
  '    Partial: ConnectionSr - SignalR interface

#Region " - - - Connections - - - "

  Public Async Function OpenStation(stationId As Integer) As Task(Of BooleanResult) Implements IConnectionSr.OpenStation
    Using _BRDing As New DebugMethod(___BRDebug.DebugMode, "stationId:" & stationId): End Using

    Try
      ' - - Setup access to the req client by the sessionId
      Dim Client = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      Client.UpdateMessageReceivedDate()

      ' Passing Nothing makes OpenDatabase use the engine's internal database, so a client can
      ' open a station without opening a database first. A failed open result is returned
      ' unchanged.
      If Client.MyriadDatabase Is Nothing Then
        Client.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.OpeningDatabaseValueText, stationId))
        Dim OR1 = Await OpenDatabase(Nothing)
        If Not OR1.IsSuccess Then
          Using _BRDedmr As New DebugExitMethod(___BRDebug.DebugMode, OR1?.ToString): End Using
          Return OR1
        End If
      End If
      Client.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.OpeningStationValueText, stationId))

      ' A negative id throws, and the Catch converts it into a failed result carrying the
      ' exception rather than letting it reach the hub.
      If stationId < 0 Then
        Throw New ArgumentException(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationIdValueIsInvalidText, stationId))
      End If

      ' Permission is checked against whichever database the client currently has open, which may
      ' be the default opened just above.
      If Not Client.MyriadUser.MyriadPermissions.CanUserAccessStation(DatabaseName:=Client.MyriadDatabase.DatabaseName, StationId:=StationId) Then
        ' - - Operator does not have permissions to this station - do not attach
        Client.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.UserDoesNotHavePermissionToOpenStationValueText, stationId), level:=RemoteLogging.LoggingLevelEnum.Low)
        Dim ER = New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DoNotHaveTheCorrectPermissionsToAccessThisStationText}
        Using _BRDedmr As New DebugExitMethod(___BRDebug.DebugMode, ER.ToString()): End Using
        Return ER
      End If

      ' Each enabler-code check below returns its own failure message, so the client learns which
      ' licence condition stopped the open.
      Dim SEC = Await Client.MyriadDatabase.ReadStationEnablerCodeAsync(StationId:=stationId, UseInvalidEC:=False, UseExpiredEC:=False)
      ' - - make sure that we actually have a code to examine
      If SEC Is Nothing Then
        Dim ER = New BooleanResult(False) With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.NoStationEnablerCodePleaseContactSystemAdminForAssistanceText}
        Using _BRDedmr As New DebugExitMethod(___BRDebug.DebugMode, ER.ToString()): End Using
        Return ER
      End If

      ' - - make sure that the station enabler code is not-expired
      If SEC.HasExpired Then
        Dim ER = New BooleanResult(False) With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.StationEnablerHasExpiredPleaseContactSystemAdminForAssistanceText}
        Using _BRDedmr As New DebugExitMethod(___BRDebug.DebugMode, ER.ToString()): End Using
        Return ER
      End If

      ' - - if this is a remote client, then be sure to validate against the licence
      Select Case Client.ClientSoftwareType
        Case ClientSoftwareTypeEnum.ClientSoftwareNode
          If Not SEC.AnywhereCloud Then
            Dim ER = New BooleanResult(False) With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.StationEnablerCodeNeedsToBeEnabledForAnywhereCloudContactYourSysAdminForAssistanceText}
            Using _BRDedmr As New DebugExitMethod(___BRDebug.DebugMode, ER.ToString()): End Using
            Return ER
          End If

        Case ClientSoftwareTypeEnum.ClientSoftwareRemote
          If Not SEC.AnywhereSelfHosted And Not SEC.AnywhereCloud Then
            Dim ER = New BooleanResult(False) With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.StationEnablerCodeNeedsToBeEnabledForAnywhereSelfHostedContactYourSysAdminForAssistanceText}
            Using _BRDedmr As New DebugExitMethod(___BRDebug.DebugMode, ER.ToString()): End Using
            Return ER
          End If

        Case ClientSoftwareTypeEnum.ClientSoftwareServerutil
          If Not SEC.PlayoutRemotePro Then
            Dim ER = New BooleanResult(False) With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.StationEnablerCodeNeedsToBeEnabledForPlayoutRemoteContactSysAdminForAssistanceText}
            Using _BRDedmr As New DebugExitMethod(___BRDebug.DebugMode, ER.ToString()): End Using
            Return ER
          End If

        Case ClientSoftwareTypeEnum.ClientSoftwareUnknown
          If Not SEC.AnywhereSelfHosted And Not SEC.AnywhereCloud And Not SEC.PlayoutRemotePro Then
            Dim ER = New BooleanResult(False) With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.StationEnablerCodeNeedsToBeEnabledAllowRemoteConnectionsContactYourSysAdminForAssistanceText}
            Using _BRDedmr As New DebugExitMethod(___BRDebug.DebugMode, ER.ToString()): End Using
            Return ER
          End If
      End Select

      ' - - define the station to use for reads/writes
      Client.StationId = stationId

      ' The station id is assigned only after every check passes, so a refused attempt leaves the
      ' client's previous station untouched. The research engine is started after the id is set
      ' and only for Schedule Plus codes.
      If SEC.SchedulePlus Then
        Await Client.InitialiseResearchEngineAsync(stationId, SEC)
      End If

      ' - - and now set the connection enabled features so that it comes up to the remote
      Client.UpdateConnectionEnabledFeatures(SEC)

      ' The same station topic object is placed in both the add and the subscribe lists. Nothing
      ' further is done with the returned result.
      If Not RemoteEditEngine.Current?.AzureMessagingProvider Is Nothing Then
        Dim TPCsAdds = New List(Of TopicStructure)
        Dim TPCsSubscribes = New List(Of TopicStructure)
        Dim TPCa As New TopicStructure() With {.Topic = TopicStructure.TopicEnum.Station, .TopicReference = stationId}
        TPCsAdds.Add(TPCa)
        TPCsSubscribes.Add(TPCa)

        Dim Ra = Await RemoteEditEngine.Current.AzureMessagingProvider.AddTopicAsync(TPCsAdds, TPCsSubscribes)
        If Not Ra Is Nothing AndAlso Ra.Result Then
          ' - - defined as an Azure Queue
        End If

      End If

      ' - - we are set to go
      Dim BR As New BooleanResult(True)
      Using _BRDedmr As New DebugExitMethod(___BRDebug.DebugMode, BR.ToString()): End Using
      Return BR

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Using _BRDedmr As New DebugExitMethod(___BRDebug.DebugMode, "Failed - exception"): End Using
      Return New BooleanResult(False, ex)

    End Try
  End Function

  ''' <summary>
  ''' Reports the playout's current time next to this server's own time. RequestTimeUtc is taken
  ''' before awaiting GetCurrentTime, so the caller can measure how long the playout took to answer.
  ''' </summary>
  Public Async Function ApplicationGetCurrentTime() As Task(Of IConnectionSr.CurrentTimeResult) Implements IConnectionSr.ApplicationGetCurrentTime
    Using _BRDing As New DebugMethod(___BRDebug.DebugMode, ""): End Using

    Dim RTR = New IConnectionSr.CurrentTimeResult
    With RTR
      Dim RequestTimeUtc = DateTime.UtcNow
      Dim R = Await GetCurrentTime()
      ' The playout fields stay unset when GetCurrentTime returns Nothing or no UTC time, which
      ' lets callers tell "no playout time" apart from a real value.
      If Not R Is Nothing AndAlso R.CurrentTimeUtc.HasValue Then
        .PlayoutRequestTimeUtc = RequestTimeUtc
        .PlayoutTimeLocal = R.CurrentTimeLocal
        .PlayoutTimeUtc = R.CurrentTimeUtc
      End If

      ' The server times are always filled in and are read after the await. They are therefore at
      ' least as late as PlayoutRequestTimeUtc.
      .RESTimeUtc = DateTime.UtcNow
      .RESTimeLocal = DateTime.Now
    End With

    Using _BRDedm As New DebugExitMethod(___BRDebug.DebugMode): End Using

    Return RTR
  End Function


#End Region ' Connections

End Class
