' Serves station schedule rules to remote SignalR clients: it reads one rule set by reference,
' lists rule-set information for a station and writes rules. Each read method looks up the
' caller's RemoteConnection from the SignalR connection id, records the incoming message, and
' turns the call away with a localised message unless that connection may manage the schedule
' remotely. Results and exceptions both go back wrapped in result objects instead of being thrown
' to the client. The short list and write methods only forward to their fuller forms with fixed
' arguments.
Imports GaldeLio.Common6
Imports GaldeLio.Localisation.Resources.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Rules
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json.Linq

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr, IPlayoutManager, IStationSr, IScheduleSr, ISecuritySr, INewsSr, INewsSr6, IImporterGroupsSr, IReportsSr, IMediaSr, IOcpSr, ICredentialsSr, IDatabaseSr, ISessionSr, IDirectorySr, ILogSr, IVoiceTracksSr, IPlayHistorySr, IAnalysisSr, IFavouritesSr, MyriadTasks.ITasksSr

    ' *************************************************************************************************
    ' Schedule Rules
    ' *************************************************************************************************

    Public Async Function ReadStationRules(rulesReference As Integer) As Task(Of ObjectResult(Of StationRules)) Implements IScheduleSr.ReadStationRules

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' The last-message time is refreshed before the permission check, so even a refused
            ' call counts as activity on the connection.
            remoteConnection.UpdateMessageReceivedDate()

            ' The permission check comes before any database access, so a refused caller gets a
            ' null value with the message and no rules are read.
            If (remoteConnection.CanRemoteManageSchedule = False) Then
                ___BRDebug.Append("Does not have Manage Schedule feature")
                Return New ObjectResult(Of StationRules)(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            remoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingStationRulesValueText, rulesReference), AppLogItemStruct.SourceTypeEnum.StationEngine, MyriadRemote6.Core.RemoteLogging.LoggingLevelEnum.Details)
            Dim rules = Await remoteConnection.MyriadDatabase.ScheduleStorage.ReadStationRulesAsync(rulesReference, True)
            Return New ObjectResult(Of StationRules)(rules)

        Catch ex As Exception
            ' Any failure, whether in the connection lookup, the log write or the database read,
            ' is logged and handed back inside the result, so the hub call itself completes
            ' normally.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            Return New ObjectResult(Of StationRules)(ex)
        Finally

        End Try
    End Function

    Public Async Function ReadStationRulesInformation() As Task(Of ObjectResult(Of List(Of StationRulesInformation))) Implements IScheduleSr.ReadStationRulesInformation

        ' Passing -1 makes the callee use the caller's own station, and False leaves deleted rule
        ' sets out.
        Return Await ReadAllStationRulesInformation(-1, False)

    End Function

    Public Async Function ReadAllStationRulesInformation(stationId As Integer, includeDeleted As Boolean) As Task(Of ObjectResult(Of List(Of StationRulesInformation))) Implements IScheduleSr.ReadAllStationRulesInformation

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            If (remoteConnection.CanRemoteManageSchedule = False) Then
                ___BRDebug.Append("Does not have Manage Schedule feature")
                Return New ObjectResult(Of List(Of StationRulesInformation))(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            ' Any negative id, not just -1, selects the station bound to the connection; for
            ' example, stationId -5 becomes remoteConnection.StationId.
            If (stationId < 0) Then stationId = remoteConnection.StationId
            Dim rulesInformation = Await remoteConnection.MyriadDatabase.ScheduleStorage.ReadStationRulesInformationAsync(stationId, includeDeleted, True)
            Return New ObjectResult(Of List(Of StationRulesInformation))(rulesInformation)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            Return New ObjectResult(Of List(Of StationRulesInformation))(ex)
        Finally

        End Try

    End Function

    Public Async Function WriteStationRules(jRules As JObject) As Task(Of IntegerResult) Implements IScheduleSr.WriteStationRules

        ' Plain writes go through the flagged write path with 0 as the flags value.
        Return Await WriteStationRulesWithFlags(jRules, 0)

    End Function

End Class
