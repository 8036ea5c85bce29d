' Serves remote clients over a SignalR hub with advert break reports and media item future moves.
' Every method first finds the caller's connection by its SignalR connection id and refreshes its
' last-message time. It then checks a permission and runs the database or report query. Results
' are wrapped in an ObjectResult. Any exception is caught and returned inside an ObjectResult, so
' the client receives a failure result instead of a hub error.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Adverts
Imports GaldeLio.MyriadDatabaseCore6.FutureMoves
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Reports.Adverts

Imports GaldeLio.MyriadPlayoutCore6.Connections.RES

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements IMediaSr

    ''' <summary>
    ''' Reads advert break information from the station's playout log, shaped by viewType. It runs
    ''' only for connections allowed to manage the schedule remotely.
    ''' </summary>
    Async Function ReadLogAdvertBreaksInformation(stationId As Integer, searchParams As ReadAdvertsParams, viewType As GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr.LogAdvertBreaksInformationEnum) As Task(Of ObjectResult(Of LogAdvertInformationResult)) Implements GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadLogAdvertBreaksInformation
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' A negative station id means the caller's own station, so -1 becomes
            ' connection.StationId before the log is looked up.
            If stationId < 0 Then
                stationId = connection.StationId
            End If

            ' Permission failure is returned as a result with no value and a localized message,
            ' and the log is never read.
            If connection.CanRemoteManageSchedule = False Then
                Const failurereason = "Does not have Manage Schedule feature"
                ___BRDebug.Append(failurereason)
                Return New ObjectResult(Of LogAdvertInformationResult)(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            Dim log = Me.GetPlayoutLog(stationId)

            ' The report layer receives the playout log rather than a station id, so the station
            ' must be resolved first.
            Dim result = Await GaldeLio.MyriadDatabaseCore6.Reports.Adverts.ReadLogAdvertInformationAsync(log, searchParams, viewType, Nothing, Nothing)
            ___BRDebug.Append2(10, "Result: " & If(result Is Nothing, "nothing", result.ToString))
            Return New ObjectResult(Of LogAdvertInformationResult)(result)
        Catch ex As Exception
            ' Lookup failures and query failures both end here, and the exception travels back
            ' inside the result.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of LogAdvertInformationResult)(ex)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same station defaulting and schedule-management gate as
    ''' ReadLogAdvertBreaksInformation, but returns per-day achieved scheduling rows.
    ''' </summary>
    Async Function ReadLogAdvertSchedulingAchievedInformation(stationId As Integer, searchParams As ReadAdvertsParams, progress As GaldeLio.Common6.ProgressClass, ct As System.Threading.CancellationToken) As Task(Of ObjectResult(Of List(Of AdvertReportDay))) Implements GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadLogAdvertSchedulingAchievedInformation
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If stationId < 0 Then
                stationId = connection.StationId
            End If

            If connection.CanRemoteManageSchedule = False Then
                Const failurereason = "Does not have Manage Schedule feature"
                ___BRDebug.Append(failurereason)
                Return New ObjectResult(Of List(Of AdvertReportDay))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText)
            End If

            ' The playout log is fetched inline for the resolved station and handed to the report
            ' call.
            Dim result = Await GaldeLio.MyriadDatabaseCore6.Reports.Adverts.ReadLogAdvertSchedulingAchievedAsync(GetPlayoutLog(stationId), searchParams, Nothing, Nothing)
            ___BRDebug.Append2(10, "Result: " & If(result Is Nothing, "nothing", result.ToString))
            Return New ObjectResult(Of List(Of AdvertReportDay))(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of AdvertReportDay))(ex)
        End Try
    End Function

    ''' <summary>
    ''' Lists future moves for media items, keyed by the station whose attributes apply, limited to
    ''' items on or before the given UTC date.
    ''' </summary>
    Async Function ReadStationMediaItemFutureMoves(attributeStationId As Integer, itemsOnOrBeforeDateUtc As DateTime) As Task(Of ObjectResult(Of List(Of MediaItemFutureMove))) Implements IMediaSr.ReadStationMediaItemFutureMoves
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            ' The null-conditional chain treats a missing user, permissions or Log entry alike as
            ' not logged in, and that check comes before any station defaulting.
            If connection?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Const failurereason = "Not logged in"
                ___BRDebug.Append(failurereason)
                Return New ObjectResult(Of List(Of MediaItemFutureMove))() With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
            End If
            ' As in the advert methods, a negative id falls back to the connection's station.
            If attributeStationId < 0 Then
                attributeStationId = connection.StationId
            End If

            Dim dbResult = Await connection.MyriadDatabase.Media.ReadStationMediaItemFutureMovesAsync(attributeStationId, itemsOnOrBeforeDateUtc)
            ' The database call already yields an ObjectResult, so it is returned unchanged
            ' without extra wrapping or logging.
            Return dbResult
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of MediaItemFutureMove))(ex)
        End Try
    End Function

    ''' <summary>
    ''' Lists future moves for one media item and needs the same login as
    ''' ReadStationMediaItemFutureMoves.
    ''' </summary>
    Async Function ReadMediaItemFutureMoves(mediaId As Integer, attributesStationId As Integer?) As Task(Of ObjectResult(Of List(Of MediaItemFutureMove))) Implements IMediaSr.ReadMediaItemFutureMoves
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            If connection?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Const failurereason = "Not logged in"
                ___BRDebug.Append(failurereason)
                Return New ObjectResult(Of List(Of MediaItemFutureMove))() With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
            End If

            ' attributesStationId is nullable and passed as given, with no fallback to the
            ' connection's station.
            Return Await connection.MyriadDatabase.Media.ReadMediaItemFutureMovesAsync(mediaId, attributesStationId)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of MediaItemFutureMove))(ex)
        End Try
    End Function
End Class
