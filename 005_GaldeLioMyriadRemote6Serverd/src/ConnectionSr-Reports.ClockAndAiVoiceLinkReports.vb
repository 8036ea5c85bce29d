' Runs two scheduling reports for the calling remote client and returns their report items. Each
' method finds the caller's RemoteConnection from the SignalR connection id and marks it as
' recently active. It then builds the report against that connection's databases for the requested
' station and UTC range, runs it in silent mode without cancellation and wraps the filled list in
' an ObjectResult. Any failure is logged and returned inside the result with an empty list,
' instead of being raised to the hub.
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Reports.SchedulingReports
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

    Public Async Function RunClockAssignmentsReport(ByVal params As ClockAssignmentsReportParams) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IReportsSr.RunClockAssignmentsReport

        ___BRDebug.EnterMethod2(DebugMode.Services, "", "RunClockAssignmentsReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Reports.vb", 111)

        Try

            'get appropriate remote connection
            Dim rCon As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' If no connection matches this id, this call throws and the Catch below handles it;
            ' the activity time is refreshed before the report runs, so a failing report still
            ' counts as activity.
            rCon.UpdateMessageReceivedDate()

            'run the report
            Dim report As New ClockAssignmentsReport(rCon.MyriadDatabase, If(params.StationId >= 0, params.StationId, rCon.StationId)) With {.DirectoryDatabase = rCon.DirectoryDatabase, .StartDateUtc = params.StartDateTimeUtc, .EndDateUtc = params.EndDateTimeUtc}
            ' The station is chosen by sign just above: a negative params.StationId such as -1
            ' falls back to the connection's own station, while 0 or a positive id such as 3 is
            ' used as given.
            report.SilentMode = True
            Dim items = New List(Of ReportItem)
            ' The report fills items in place; with Nothing as the second argument and
            ' CancellationToken.None, nothing here can stop the run before it finishes or throws.
            Await report.CreateReportWorkAsync(items, Nothing, CancellationToken.None)

            'return the results
            Return New ObjectResult(Of List(Of ReportItem))(items)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "Failed to run Clock Assignments Report", ex, True, False)
            ' An empty list is sent instead of Nothing alongside the exception, so callers can
            ' read the items without a null check.
            Return New ObjectResult(Of List(Of ReportItem))(New List(Of ReportItem), ex)

        Finally

            ' Runs on both success and failure, pairing with the EnterMethod2 trace at the start.
            ___BRDebug.ExitMethod2(DebugMode.Services, "", "RunClockAssignmentsReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Reports.vb", 135)
        End Try

    End Function

    ''' <summary>
    ''' Same flow as RunClockAssignmentsReport, including the negative-station fallback; only the
    ''' report type, the params type and the logged message differ.
    ''' </summary>
    Public Async Function RunAiVoiceLinkCreationReport(ByVal params As ScheduledLog.AiVoiceLinkCreationReportParams) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IReportsSr.RunAiVoiceLinkCreationReport

        ___BRDebug.EnterMethod2(DebugMode.Services, "", "RunAiVoiceLinkCreationReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Reports.vb", 140)

        Try

            'get appropriate remote connection
            Dim rCon As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rCon.UpdateMessageReceivedDate()

            'run the report
            Dim report As New ScheduledLog.AiVoiceLinkCreationReport(rCon.MyriadDatabase, If(params.StationId >= 0, params.StationId, rCon.StationId)) With {.DirectoryDatabase = rCon.DirectoryDatabase, .StartDateUtc = params.StartDateTimeUtc, .EndDateUtc = params.EndDateTimeUtc}
            report.SilentMode = True
            Dim items = New List(Of ReportItem)
            Await report.CreateReportWorkAsync(items, Nothing, CancellationToken.None)

            'return the results
            Return New ObjectResult(Of List(Of ReportItem))(items)

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "Failed to run AI Voice Link Creation Report", ex, True, False)
            Return New ObjectResult(Of List(Of ReportItem))(New List(Of ReportItem), ex)

        Finally

            ___BRDebug.ExitMethod2(DebugMode.Services, "", "RunAiVoiceLinkCreationReport", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Reports.vb", 166)
        End Try

    End Function

End Class
