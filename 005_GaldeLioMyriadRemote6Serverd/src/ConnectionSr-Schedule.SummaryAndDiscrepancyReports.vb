' Two hub methods let a remote client request scheduled log reports for a station over a UTC time
' window, one using the summary report class and one the discrepancy report class. Each finds the
' caller's connection from the SignalR connection id and resolves which station to use. It then
' logs the request, builds a report over that station's playout log and awaits it filling a list.
' Outcomes and exceptions go back wrapped in ObjectResult, so errors reach the client as a result
' value rather than as a hub exception.
#If True Then
Imports System.Data.SqlClient

Imports System.Threading
Imports GaldeLio.Common6

Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadMediaEngineCore6

Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

    ''' <summary>
    ''' Resolves the station, configures a summary report over the station's playout log and returns
    ''' the filled item list, or an ObjectResult carrying an error message or exception.
    ''' </summary>
    Public Async Function ReadScheduledLogSummaryReport(params As IScheduleSr.ScheduledLogReportParams) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IScheduleSr.ReadScheduledLogSummaryReport
        Const debugLevel As DebugMode = DebugMode.Errors
        ___BRDebug.EnterMethod2(debugLevel, "", "ReadScheduledLogSummaryReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 3686)

        Try
            ' Any exception from here down that the inner Try does not catch, such as one from
            ' GetPlayoutLog, goes to the outer Catch, which reports it with the text "couldn't
            ' find connection".
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With connection
                .UpdateMessageReceivedDate()

                ' A negative StationId means the connection's own station should be used; this
                ' writes that value back into params.
                If params.StationId < 0 Then
                    params.StationId = .StationId
                End If

                ' Still negative after the fallback (for example -1 from both params and
                ' connection), so no report is built and the client gets a null list with an error
                ' message.
                If params.StationId < 0 Then
                    Dim errorMessage = My.Resources.DatabaseResources.NoStationSelectedText

                    ___BRDebug.Append(errorMessage, debugLevel, DebugIndent.None)

                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, My.Resources.DatabaseResources.NoStationSelectedText)
                End If

                .AddToLog(My.Resources.PlayoutStringResources.ReadingScheduleSummaryReportText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

                Dim log = GetPlayoutLog(params.StationId)

                Dim report As New ScheduledLog.ScheduledHourSummaryReport

                report.SilentMode = True
                report.MyriadDatabase = connection.MyriadDatabase
                report.Log = log
                ' The range is passed through unconverted, so callers must already supply UTC
                ' values.
                report.StartDateUtc = params.StartDateTimeUtc
                report.EndDateUtc = params.EndDateTimeUtc

                Dim list As New List(Of ReportItem)

                Try
                    ' Passes no cancellation, so the report runs to completion; items are appended
                    ' to list in place.
                    Await report.CreateReportWorkAsync(list, Nothing, CancellationToken.None)

                    Return New ObjectResult(Of List(Of ReportItem))(list)
                Catch ex As Exception
                    ' Report failures come back as a result without going through ReportError,
                    ' unlike the setup failures in the outer Catch.
                    Return New ObjectResult(Of List(Of ReportItem))(ex)
                End Try

            End With

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)

            Return New ObjectResult(Of List(Of ReportItem))(ex)
        Finally
            ' Runs on every exit, including the early return for a missing station.
            ___BRDebug.ExitMethod2(debugLevel, "", "ReadScheduledLogSummaryReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 3730)
        End Try

    End Function

    ''' <summary>
    ''' Follows the summary method step for step; only the log text and report class differ, so any
    ''' change to station resolution or error handling belongs in both methods.
    ''' </summary>
    Public Async Function ReadScheduledLogDiscrepancyReport(params As IScheduleSr.ScheduledLogReportParams) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IScheduleSr.ReadScheduledLogDiscrepancyReport
        Const debugLevel As DebugMode = DebugMode.Errors
        ___BRDebug.EnterMethod2(debugLevel, "", "ReadScheduledLogDiscrepancyReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 3736)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With connection
                .UpdateMessageReceivedDate()

                If params.StationId < 0 Then
                    params.StationId = .StationId
                End If

                If params.StationId < 0 Then
                    Dim errorMessage = My.Resources.DatabaseResources.NoStationSelectedText

                    ___BRDebug.Append(errorMessage, debugLevel, DebugIndent.None)

                    Return New ObjectResult(Of List(Of ReportItem))(Nothing, My.Resources.DatabaseResources.NoStationSelectedText)
                End If

                .AddToLog(My.Resources.PlayoutStringResources.ReadingScheduleDiscrepancyReportText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

                Dim log = GetPlayoutLog(params.StationId)

                ' The discrepancy report takes the same database, log and UTC range settings as
                ' the summary report.
                Dim report As New ScheduledLog.ScheduledLogDiscrepancyReport

                report.SilentMode = True
                report.MyriadDatabase = connection.MyriadDatabase
                report.Log = log
                report.StartDateUtc = params.StartDateTimeUtc
                report.EndDateUtc = params.EndDateTimeUtc

                Dim list As New List(Of ReportItem)

                Try
                    ' Also runs uncancellable and fills list in place before it is wrapped in a
                    ' successful result.
                    Await report.CreateReportWorkAsync(list, Nothing, CancellationToken.None)

                    Return New ObjectResult(Of List(Of ReportItem))(list)
                Catch ex As Exception
                    Return New ObjectResult(Of List(Of ReportItem))(ex)
                End Try

            End With

        Catch ex As Exception
            ' Reached for a missing connection and for any other setup failure; the exception is
            ' returned to the client after being reported.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)

            Return New ObjectResult(Of List(Of ReportItem))(ex)
        Finally
            ___BRDebug.ExitMethod2(debugLevel, "", "ReadScheduledLogDiscrepancyReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Schedule.vb", 3782)
        End Try

    End Function

End Class
#End If
