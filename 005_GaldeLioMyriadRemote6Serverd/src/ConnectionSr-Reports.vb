' Runs three reports for a remote client against the database held by that client's connection.
' Each hub method follows the same path: it looks up the caller's remote connection by SignalR
' connection id, refreshes its message-received time, builds a report object from the given
' parameters, awaits it and wraps the resulting list in an ObjectResult. On any exception the
' error is reported and an empty list is returned together with the exception, so callers get a
' list either way.
#Region "Imports Statements"

Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Reports.SchedulingReports
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Reports
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadDatabaseCore6.MediaItems
Imports GaldeLio.MyriadDatabaseCore6.Events
Imports GaldeLio.MyriadDatabaseCore6.Persistence
Imports GaldeLio.MyriadDatabaseCore6.Players.Scheduled
Imports Newtonsoft.Json
#End Region

Partial Class ConnectionSr


	Public Async Function RunDuplicateMediaReport(params As DuplicateMediaReportParams) As Task(Of ObjectResult(Of List(Of DuplicateMediaResult))) Implements IConnectionSr.RunDuplicateMediaReport
		Try
			Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

			rc.UpdateMessageReceivedDate()


			' The report reads from the caller's own connection database, with the client's
			' parameters passed through unchanged.
			Dim duplicateMediaReport As DuplicateMediaReport = New DuplicateMediaReport(rc.MyriadDatabase, params)

			Dim result = Await duplicateMediaReport.FindDuplicatesAsync()
			Dim newResult = result
			JsonConvert.SerializeObject(newResult)
			Return New ObjectResult(Of List(Of DuplicateMediaResult))(newResult)
		Catch ex As Exception
			ReportError(, "Failed to run Duplicate Media Report", ex)
			Return New ObjectResult(Of List(Of DuplicateMediaResult))(New List(Of DuplicateMediaResult), ex)
		End Try
	End Function

	Public Async Function RunTopItemTestedItemsReport(params As TopItemTestedItemsReportParams) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IConnectionSr.RunTopItemTestedItemsReport
		Try
			Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

			rc.UpdateMessageReceivedDate()

			' The log is chosen by the station id exactly as the client sent it; unlike the
			' most-played report below, no fallback to the connection's station is applied here.
			Dim playoutLog As MyriadLog = GetPlayoutLog(params.StationId)
			Dim report As New TopItemTestedItemsReport With {
				.Log = playoutLog,
				.MyriadDatabase = rc.MyriadDatabase,
				.StartDateUtc = params.StartDateTimeUtc,
				.EndDateUtc = params.EndDateTimeUtc,
				.SilentMode = True,
				.ItemType = params.ItemType
			}


			' The report fills a list supplied by the caller rather than returning one, so on
			' success an empty list means the report produced no rows.
			Dim result = New List(Of ReportItem)
			Await report.CreateReportWorkAsync(result)
			Return New ObjectResult(Of List(Of ReportItem))(result)
		Catch ex As Exception
			ReportError(, "Failed to run Top Item Tested Items Report", ex)
			Return New ObjectResult(Of List(Of ReportItem))(New List(Of ReportItem), ex)
		End Try
	End Function

	Public Async Function RunMostPlayedItemsReport(params As IReportsSr.MostPlayedReportParams) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IConnectionSr.RunMostPlayedItemsReport
		Try
			Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

			rc.UpdateMessageReceivedDate()

			' A negative station id means "use this connection's station": for example, -1 becomes
			' rc.StationId, while 0 is kept. The params object itself is changed, and it is then
			' handed whole to the report, so the report sees the substituted id.
			If params.StationId < 0 Then
				params.StationId = rc.StationId
			End If

			Dim report As New PlayLog.MostPlayedReport With {
				.MyriadDatabase = rc.MyriadDatabase,
				.StartDateUtc = params.StartDateTimeUtc,
				.EndDateUtc = params.EndDateTimeUtc,
				.Params = params
			}

			Dim result = New List(Of ReportItem)
			Await report.CreateReportWorkAsync(result)
			Return New ObjectResult(Of List(Of ReportItem))(result)
		Catch ex As Exception
			ReportError(, "Failed to run Most Played Report", ex)
			Return New ObjectResult(Of List(Of ReportItem))(New List(Of ReportItem), ex)
		End Try
	End Function

End Class
