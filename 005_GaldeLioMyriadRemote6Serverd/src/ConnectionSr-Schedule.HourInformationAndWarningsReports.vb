Imports System.Threading.Tasks
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.Others.Models
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Broadcast
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Items.Music
Imports GaldeLio.MyriadPlayoutCore6.Schedule.SchedulerDestinations
Imports GaldeLio.MyriadRemote6.Core
Imports System.Linq
Imports GaldeLio.MyriadDatabaseCore6.Scheduling.Models
Imports GaldeLio.MyriadDatabaseCore6.Settings
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadPlayoutCore6.Items.Formats

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Station Rules"

    ''' <summary>
    '''     Sets the specified station rules as the current and default station rules.
    ''' </summary>
    Public Async Function SetStationRulesAsDefault(stationId As Integer, rulesReference As Integer) As Task(Of BooleanResult) Implements IScheduleSr.SetStationRulesAsDefault
        ' Handles schedule-related hub calls from remote clients: setting a station's default
        ' rules, returning the news database settings, and building the scheduled log hour
        ' information and warnings reports. Each call looks up the caller's RemoteConnection from
        ' the SignalR connection id, marks it as active, then checks settings or permissions
        ' before it touches storage or reports. A negative station id stands for the connection's
        ' own station. Failures are turned into result objects that carry a message or an
        ' exception, so the client receives a failed result rather than an exception. The Finally
        ' blocks close the debug trace on each exit from their Try.
        Const debugLevel As DebugMode = DebugMode.Informational
        ___BRDebug.EnterMethod2(debugLevel, $"stationId: {stationId}, rulesReference: {rulesReference}")

        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            If Not remoteConnection.CanRemoteManageSchedule Then
                ___BRDebug.Append("Does not have Manage Schedule feature", debugLevel)
                Return New BooleanResult(False, RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            ' A null user, null permissions or null Log all count as not logged in, and returning
            ' here lets the next check read MyriadUser and MyriadPermissions without null checks.
            If remoteConnection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in", debugLevel)
                Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotLoggedInText)
            End If

            If Not remoteConnection.MyriadUser.MyriadPermissions.General.CanEditScheduleClocks Then
                ___BRDebug.Append("Doesn't have CanEditScheduleClocks permissions", debugLevel)
                Return New BooleanResult(False, PlayoutStringResources.NoPermissionsToEditStationRulesText)
            End If

            ' The station id is substituted only after the checks, which look at the connection
            ' and not at the requested station. For example, -1 becomes the connection's
            ' StationId, while 7 is used as given.
            If stationId < 0 Then
                stationId = remoteConnection.StationId
            End If

            remoteConnection.AddToLog(String.Format(PlayoutStringResources.SettingTheDefaultStationRulesToRulesReferenceText, stationId, rulesReference), AppLogItemStruct.SourceTypeEnum.ScheduleRules, LoggingLevelEnum.Normal)

            Dim result = Await remoteConnection.MyriadDatabase.ScheduleStorage.SetStationRulesAsDefaultAsync(stationId, rulesReference, True)
            Return New BooleanResult(result)

        Catch ex As Exception
            ' Every failure, including one from the storage call, is reported under this message,
            ' and the message returned by ReportError travels to the client together with the
            ' exception.
            Dim message = ___BRDebug.ReportError(msg:="couldn't find connection", ex:=ex)
            Return New BooleanResult(message, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Informational)
        End Try

    End Function

#End Region

#Region "News"

    Public Async Function GetNewsDatabaseSettings() As Task(Of ObjectResult(Of NewsDatabaseSettings)) Implements GaldeLio.MyriadRemote6.Core.News.INewsSr.GetNewsDatabaseSettings
        ' No other Await occurs in this method, so it completes synchronously, and this line only
        ' gives the Async function something to await.
        Await Task.CompletedTask

        ___BRDebug.EnterMethod2(DebugMode.Informational)

        ' This setting is checked before the Try and the connection lookup, so a disabled news
        ' database neither updates the connection's activity date nor reaches the Finally, which
        ' is why ExitMethod2 is called here directly.
        If Not My.Application.RemoteEditServerSettings.UseNewsDatabase Then
            ___BRDebug.ExitMethod2(DebugMode.Informational, "News database access disabled")
            Return New ObjectResult(Of NewsDatabaseSettings)(Nothing, PlayoutStringResources.RESNotConfiguredToUseMyriadNewsDatabaseText)
        End If

        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            ' A connection without an open news database gets a failure message instead of a null
            ' settings object.
            If remoteConnection.MyriadNewsDatabase Is Nothing Then
                Return New ObjectResult(Of NewsDatabaseSettings)(Nothing, PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            Return New ObjectResult(Of NewsDatabaseSettings)(remoteConnection.MyriadNewsDatabase.DatabaseSettings)

        Catch ex As Exception
            ___BRDebug.ReportError(msg:=RESStringResources.CouldntFindConnectionErrorText, ex:=ex)
            Return New ObjectResult(Of NewsDatabaseSettings)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Informational)
        End Try

    End Function

#End Region

#Region "Reports"

    Public Async Function ReadScheduledLogHourInformationReport(params As IScheduleSr.ScheduledLogReportParams) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IScheduleSr.ReadScheduledLogHourInformationReport
        ___BRDebug.EnterMethod2(DebugMode.Informational)
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            With remoteConnection
                .UpdateMessageReceivedDate()
                ' Writing back into params means the report below uses the resolved id. For
                ' example, StationId -1 on a connection whose StationId is 3 becomes 3.
                If params.StationId < 0 Then
                    params.StationId = .StationId
                End If

                ' This is checked again after substitution, because if the connection itself has a
                ' negative StationId there is no station to report on.
                If params.StationId < 0 Then
                    ___BRDebug.Append(DatabaseResources.NoStationSelectedText)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, DatabaseResources.NoStationSelectedText)
                End If

                remoteConnection.AddToLog(PlayoutStringResources.ReadingScheduleHourInfoReportText, AppLogItemStruct.SourceTypeEnum.ScheduleRules, LoggingLevelEnum.Verbose)

                Dim playoutLog = GetPlayoutLog(params.StationId)
                Dim report As New ScheduledLog.ScheduledHourInformationReport
                With report
                    ' set for Silent mode
                    .SilentMode = True

                    ' Unlike the warnings report, this report is given the connection's database
                    ' as well as the playout log.
                    .MyriadDatabase = remoteConnection.MyriadDatabase
                    .Log = playoutLog
                    .StartDateUtc = params.StartDateTimeUtc
                    .EndDateUtc = params.EndDateTimeUtc
                    Dim items As New List(Of ReportItem)

                    ' Errors here are returned directly and never reach the outer Catch, so they
                    ' are not passed to ReportError.
                    Try
                        Dim success = Await .CreateReportWorkAsync(items, Nothing, Nothing)
                        ' CreateReportWorkAsync fills items in place, and a False result discards
                        ' whatever it added and returns a fixed failure message.
                        If Not success Then Return New ObjectResult(Of List(Of ReportItem))(Nothing, "couldn't create the report")
                        Return New ObjectResult(Of List(Of ReportItem))(items)
                    Catch ex As Exception
                        Return New ObjectResult(Of List(Of ReportItem))(ex)
                    End Try
                End With
            End With

        Catch ex As Exception
            ___BRDebug.ReportError(msg:="couldn't find connection", ex:=ex)
            Return New ObjectResult(Of List(Of ReportItem))(ex)
        Finally
            ' This also runs for the returns inside the nested With blocks, so every exit path
            ' closes the trace.
            ___BRDebug.ExitMethod2(DebugMode.Informational)
        End Try
    End Function

    Public Async Function ReadScheduledLogWarningsReport(params As IScheduleSr.ScheduledLogReportParams) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IScheduleSr.ReadScheduledLogWarningsReport
        ' Follows the same steps as the hour information report: resolve the station, log the read
        ' at Verbose level, then build the report from the playout log.
        ___BRDebug.EnterMethod2(DebugMode.Informational)
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            With remoteConnection
                .UpdateMessageReceivedDate()
                If params.StationId < 0 Then
                    params.StationId = .StationId
                End If

                If params.StationId < 0 Then
                    ___BRDebug.Append(DatabaseResources.NoStationSelectedText)
                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, DatabaseResources.NoStationSelectedText)
                End If
                remoteConnection.AddToLog(PlayoutStringResources.ReadingScheduleWarningsReportText, AppLogItemStruct.SourceTypeEnum.ScheduleRules, LoggingLevelEnum.Verbose)

                Dim playoutLog = GetPlayoutLog(params.StationId)
                ' No database is assigned to this report, which receives only the log and the UTC
                ' range.
                Dim report As New ScheduledLog.ScheduleWarningsReport
                With report
                    ' set for Silent mode
                    .SilentMode = True

                    .Log = playoutLog
                    .StartDateUtc = params.StartDateTimeUtc
                    .EndDateUtc = params.EndDateTimeUtc
                    Dim items As New List(Of ReportItem)

                    Try
                        Dim success = Await .CreateReportWorkAsync(items, Nothing, Nothing)
                        If Not success Then Return New ObjectResult(Of List(Of ReportItem))(Nothing, "couldn't create the report")
                        Return New ObjectResult(Of List(Of ReportItem))(items)
                    Catch ex As Exception
                        Return New ObjectResult(Of List(Of ReportItem))(ex)
                    End Try
                End With
            End With

        Catch ex As Exception
            ___BRDebug.ReportError(msg:="couldn't find connection", ex:=ex)
            Return New ObjectResult(Of List(Of ReportItem))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Informational)
        End Try

    End Function

#End Region

End Class
