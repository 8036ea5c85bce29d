' These hub methods serve remote SignalR clients. Each one looks up the caller's RemoteConnection
' from the connection id, stamps its message-received time and writes a line to that connection's
' log. It then delegates to the station's playout log or to the Myriad database. One method finds
' the nearest item sequence base within offset and hour limits. Another adds a whole log hour
' after a permission check. The third picks the first station the user may access whose enabler
' code allows the requested capabilities and client type. Every method catches exceptions, reports
' them and returns a failed result object instead of throwing.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
 Inherits Hub(Of ICallbackSr)
 Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, MyriadTasks.ITasksSr, IConnectionSr, IDirectorySr, IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr

#Region "Logging"

#Region "Log Items"


 ''' <summary>
 ''' The answer comes back as an IntegerResult. On any failure the value is 0 with the exception
 ''' attached, so callers must check the result's error rather than read 0 as a sequence base.
 ''' </summary>
 Public Async Function ReadNearestItemSequenceBaseByOffsetAsync(stationId As Integer, sequenceBase As LogItemSequence, maxOffset As Integer, maxHours As Integer) As Task(Of IntegerResult) _
  Implements IPlayoutManager.ReadNearestItemSequenceBaseByOffsetAsync
  EnterMethod2(DebugMode.SignalR, "stationId" & stationId)
  Try
   ' The lookup is keyed by the SignalR connection id. If no connection is found, the next call
   ' throws and the Catch turns that into a failed result.
   Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
   remoteConnection.UpdateMessageReceivedDate()

   remoteConnection.AddToLog(String.Format(PlayoutStringResources.ReadingLogNearestItemSequenceBaseFromIndexValueText, sequenceBase))

   Dim nearestBase As Integer = Await GetPlayoutLog(stationId).ReadNearestItemSequenceBaseByOffsetAsync(sequenceBase, maxOffset, maxHours)

   Return New IntegerResult(nearestBase)
  Catch ex As Exception
   ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
   Return New IntegerResult(0, ex)
  Finally
   ExitMethod2(DebugMode.SignalR, "")
  End Try
 End Function

#End Region

 ''' <summary>
 ''' The order of steps is: permission check, optional id resolution, adding the hour, optionally
 ''' restoring the hour's last-modified time, then stamping the replication date for replication
 ''' clients.
 ''' </summary>
 Async Function AddLogHour(params As AddLogHourParams) As Task(Of BooleanResult) Implements ILogSr.AddLogHour
  EnterMethod2(DebugMode.SignalR, "stationId" & params.StationId)
  Try
   Dim myriadLog As MyriadLog
   Dim sequenceItem As LogItem

   Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

   With remoteConnection
    .UpdateMessageReceivedDate()
    remoteConnection.AddToLog(String.Format(PlayoutStringResources.AddingLogHourValueText, params.HourDateTimeUtc.ToLocalTime))

    ' The first SequenceItem supplies the sequence base and last-modified time used after AddHour.
    ' When the items contain none, the restore step is skipped.
    sequenceItem = params.LogItems.Where(Function(l) l.ItemType = MyriadItemTypes.SequenceItem).FirstOrDefault

    ' This is only true when the hour belongs to the connection's own station and that connection
    ' has a playout client that reports on-air control. Editing another station's hour never
    ' counts as on-air controller.
    Dim isOnAirController = params.StationId = .StationId AndAlso remoteConnection.PlayoutRemoteManagerClient IsNot Nothing AndAlso remoteConnection.PlayoutRemoteManagerClient.IsOnAirController


    ' Any result other than Ok rejects the call before the playout log is fetched or changed.
    Dim canEditHourResult = PlayoutCoreShared.CanEditHourResult(.MyriadUser, .MyriadDatabase?.DatabaseName, params.StationId, isOnAirController, params.HourDateTimeUtc, True)
    If canEditHourResult <> PlayoutCoreShared.CanEditHourResultEnum.Ok Then
     ExitMethod2(DebugMode.SignalR, "User does not have can permission to edit the scheduled hour")

     Return New BooleanResult(False, PlayoutStringResources.UserDoesNotHavePermissionsToEditTheScheduledHourText)
    End If

    myriadLog = GetPlayoutLog(params.StationId)

    If params.ResolveIds Then
     ' Ids are resolved before AddHour, so the items reach the log with title and artist ids
     ' filled in.
     Await remoteConnection.MyriadDatabase.ResolveLogItemsTitleAndArtistIdsAsync(params.LogItems)
    End If
   End With

   Dim result = myriadLog.AddHour(params.HourDateTimeUtc, params.LogItems, params.UpdateTiming, params.ActionLogNotes, params.AddToHistory, True)

   ' AddHour stamps the hour's last-modified time, so here it is set back to the sequence item's
   ' own value in UTC. A failure makes the call fail even though the hour was already added.
   If params.InhibitAutoUpdateLastModified AndAlso sequenceItem IsNot Nothing Then
    Dim setHourResult = Await myriadLog.SetHourLastModifiedAsync(sequenceItem.ItemSequence.SequenceBase, sequenceItem.LastModifiedDateTime.ToUniversalTime)

    ' In VB a Nothing string compares equal to "", so a Nothing setHourResult counts as success
    ' here.
    If setHourResult?.FailOrExceptionMessage() <> "" Then
     'warning is an error!
     Return New BooleanResult(False, setHourResult.FailOrExceptionMessage())
    End If

   End If

   ' Replication clients record the current UTC time as the station's last scheduled log
   ' replication date.
   If remoteConnection.IsReplicationClient AndAlso myriadLog IsNot Nothing Then
    myriadLog.StationSettings?.SetLastScheduledLogReplicationDate(Date.UtcNow)
   End If

   Return New BooleanResult(result)
  Catch ex As Exception
   ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
   Return New BooleanResult(False, ex)
  Finally
   ExitMethod2(DebugMode.SignalR, "")
  End Try
 End Function

#End Region

#Region "Database"

 ''' <summary>
 ''' Returns the first matching station, or an empty result when none qualifies or the list is
 ''' Nothing.
 ''' </summary>
 Async Function ReadFirstFeatureCapableStation(stationType As StationInfo.StationTypeEnum, capabilities As IDatabaseSr.FeatureCapableFlags) As Task(Of ObjectResult(Of StationInfo)) Implements IDatabaseSr.ReadFirstFeatureCapableStation, INewsSr6.ReadFirstFeatureCapableStation
  EnterMethod2(DebugMode.SignalR, String.Format("stationType:{0}, capabilities: {1}", stationType, capabilities))
  Try
   Dim remoteConnection As RemoteConnection
   Dim remoteDatabase As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
   remoteConnection = remoteDatabase
   remoteConnection.UpdateMessageReceivedDate()

   remoteConnection.AddToLog(String.Format(PlayoutStringResources.FindingFirstStationsOfTypeValueText, stationType, capabilities))

   ' Without an open database no station can be read, so the call fails early with a message
   ' instead of an exception.
   If remoteConnection.MyriadDatabase Is Nothing Then
    ReportError(RESStringResources.CouldntFindConnectionErrorText, "Reading feature capable stations requires an open Myriad Database")

    Return New ObjectResult(Of StationInfo)(Nothing, PlayoutStringResources.ListingAvailableStationsRequiresOpenMyriadDatabaseText)
   End If

   ' Only News and EditSchedule narrow the database query. Play and NewText are checked per
   ' station against its enabler code further down.
   Dim requiredFeatureFlags As EnablerCodeFeaturesFlags = 0

   If (capabilities And IDatabaseSr.FeatureCapableFlags.News) <> 0 Then
    requiredFeatureFlags = requiredFeatureFlags Or EnablerCodeFeaturesFlags.News
   End If

   If (capabilities And IDatabaseSr.FeatureCapableFlags.EditSchedule) <> 0 Then
    requiredFeatureFlags = requiredFeatureFlags Or EnablerCodeFeaturesFlags.Schedule
   End If

   Dim allStations = Await remoteConnection.MyriadDatabase.ReadAllFeaturesEnabledStationsAsync(stationType, requiredFeatureFlags)

   If allStations IsNot Nothing Then
    For Each station In allStations.ToList 'don't modify collection in foreach or linq 
     If remoteConnection.MyriadUser.MyriadPermissions.CanUserAccessStation(remoteDatabase.MyriadDatabase.DatabaseName, station.StationId) = False Then
      allStations.Remove(station)

      Continue For
     End If

     Dim stationEnablerCode = Await remoteConnection.MyriadDatabase.ReadStationEnablerCodeAsync(station.StationId)

     If stationEnablerCode Is Nothing Then
      allStations.Remove(station)

      Continue For
     End If

     ' AnywhereCloud clients need the AnywhereCloud flag and PlayoutRemotePro clients need their
     ' own flag. Every other client type is accepted if either the self-hosted or the cloud flag
     ' is set.
     Select Case remoteConnection.ClientSoftwareType
      Case ClientSoftwareTypeEnum.AnywhereCloud
       If stationEnablerCode.AnywhereCloud = False Then
        allStations.Remove(station)

        Continue For
       End If

      Case ClientSoftwareTypeEnum.PlayoutRemotePro
       If stationEnablerCode.PlayoutRemotePro = False Then
        allStations.Remove(station)

        Continue For
       End If

      Case Else
       If stationEnablerCode.AnywhereSelfHosted = False AndAlso stationEnablerCode.AnywhereCloud = False Then
        allStations.Remove(station)

        Continue For
       End If
     End Select

     ' Play and NewText both require at least one Playout feature in the station's enabler code.
     If (capabilities And IDatabaseSr.FeatureCapableFlags.Play) <> 0 Then
      If stationEnablerCode.HasAnyFeaturesEnabled(EnablerCodeFeaturesFlags.Playout) = False Then
       allStations.Remove(station)

       Continue For
      End If
     End If

     If (capabilities And IDatabaseSr.FeatureCapableFlags.EditSchedule) <> 0 Then
      If stationEnablerCode.AnywhereSchedule = False Then
       allStations.Remove(station)

       Continue For
      End If
     End If

     If (capabilities And IDatabaseSr.FeatureCapableFlags.News) <> 0 Then
      If stationEnablerCode.AnywhereNews = False Then
       allStations.Remove(station)

       Continue For
      End If
     End If

     If (capabilities And IDatabaseSr.FeatureCapableFlags.NewText) <> 0 Then
      If stationEnablerCode.HasAnyFeaturesEnabled(EnablerCodeFeaturesFlags.Playout) = False Then
       allStations.Remove(station)

       Continue For
      End If
     End If

     ' The loop ends at the first station that survives every check, so results follow the order
     ' the database returned. Stations removed earlier only shrink allStations, which is not
     ' returned.
     Return New ObjectResult(Of StationInfo)(station) 'return first station found
    Next
   End If

   Return New ObjectResult(Of StationInfo)
  Catch ex As Exception
   ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
   Return New ObjectResult(Of StationInfo)(ex)
  Finally
   ExitMethod2(DebugMode.SignalR, "")
  End Try

 End Function

#End Region

End Class
