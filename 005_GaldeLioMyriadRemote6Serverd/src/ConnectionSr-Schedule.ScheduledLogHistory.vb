' These SignalR hub methods return a media item's scheduled log history, with any rule results, to
' a remote client. Each call finds the caller's connection from the SignalR connection id and
' calls UpdateMessageReceivedDate on it. It then wraps the media item, which may be Nothing, in a
' MediaItemViewModel and a MediaItemInfoViewModel, and awaits that model's async read against the
' connection's database. The rule results and history are copied into a ScheduledLogHistoryResult.
' Failures come back as an ObjectResult holding either a resource message or the caught exception,
' and the Finally block closes the entry and exit logging.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements IScheduleSr

#Region "Schedule"


    ''' <summary>
    ''' Unlike the two range reads below, this one needs the media item to exist and returns a
    ''' not-found message when it doesn't.
    ''' </summary>
    Public Async Function ReadScheduledLogHistoryAndWarnings(ByVal mediaId As Integer, ByVal stationId As Integer, ByVal testDateUtc As Date, ByVal ignoreLogReference As Integer) As Task(Of ObjectResult(Of ScheduledLogHistoryResult)) Implements IScheduleSr.ReadScheduledLogHistoryAndWarnings
        EnterMethod2(DebugMode.Remote, $"mediaId: {mediaId}, stationId:{stationId}, testDateUtc:{testDateUtc}, ignoreLogReference: {ignoreLogReference}")
        Try

            ' If this lookup yields Nothing, the next line throws a NullReferenceException, which
            ' the Catch returns as an exception result.
            Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()
            Dim media = conn.ServiceInstance.ReadMediaItem(mediaId, MediaItemAdditionalInfoEnum.None, True, True)

            If media Is Nothing Then
                Return New ObjectResult(Of ScheduledLogHistoryResult)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemCouldNotBeFoundText)
            End If

            Dim viewmodel = New MediaItemViewModel(media, False)
            Dim detailed As New MediaItemInfoViewModel(viewmodel, ignoreLogReference)
            ' ToLocalTime treats a Date whose Kind is Unspecified as UTC and leaves a Local one
            ' unchanged. So a value sent as 12:00 UTC reaches the read as 12:00 plus the server's
            ' offset.
            Dim readResults = Await detailed.ReadScheduledLogHistoryAndWarningsAsync(conn.MyriadDatabase, stationId, True, True, testDateUtc.ToLocalTime, 28, True, Nothing, True)
            ' The read reports success as a Boolean, and False becomes a message-only result with
            ' a Nothing payload.
            If Not readResults Then
                Return New ObjectResult(Of ScheduledLogHistoryResult)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemHistoryAndWarningsCouldNotBeReadText)
            End If

            Dim result As New ScheduledLogHistoryResult With {.MediaId = mediaId, .StationId = stationId}
            ' When RulesResults is Nothing, RuleResults keeps its default, because calling ToList
            ' on Nothing would throw.
            If detailed.RulesResults IsNot Nothing Then
                result.RuleResults = detailed.RulesResults.ToList
            End If
            result.ScheduledLogHistory = detailed.ScheduledLogHistory

            Return New ObjectResult(Of ScheduledLogHistoryResult)(result)
        Catch ex As Exception
            ' Any exception thrown in the Try reaches this handler, not only a failed lookup, and
            ' is returned inside the result rather than rethrown.
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of ScheduledLogHistoryResult)(ex)
        Finally
            ' Finally runs on every path, including the early returns, so each EnterMethod2 is
            ' paired with an ExitMethod2.
            ExitMethod2(DebugMode.Remote, "")
        End Try
    End Function


    ''' <summary>
    ''' This reads history between two dates, optionally narrowed to one media item and a list of
    ''' artist ids.
    ''' </summary>
    Public Async Function ReadScheduledLogHistory(stationId As Integer, ByVal startDateUtc As Date, ByVal endDateUtc As Date, ByVal mediaId As Integer, ByVal artists As List(Of Integer)) As Task(Of ObjectResult(Of ScheduledLogHistoryResult)) Implements IScheduleSr.ReadScheduledLogHistory
        EnterMethod2(DebugMode.Remote, $"mediaId: {mediaId}, stationId:{stationId}, startDateUtc:{startDateUtc}, endDateUtc{endDateUtc}")
        Try

            Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            'defaults
            Dim media As MediaItem = Nothing
            ' A mediaId of zero or less leaves media as Nothing. A positive id whose item can't be
            ' read also continues with Nothing, because there is no not-found check here.
            If mediaId > 0 Then
                media = conn.ServiceInstance.ReadMediaItem(mediaId, MediaItemAdditionalInfoEnum.None, True, True)
            End If

            Dim viewmodel = New MediaItemViewModel(media, False)
            ' This passes 0 where the first method passes its ignoreLogReference.
            Dim detailed As New MediaItemInfoViewModel(viewmodel, 0)
            ' This overload always passes True in the position where the params overload passes
            ' OnlyGoodStatusItems.
            Dim readResults = Await detailed.ReadScheduledLogHistoryAsync(conn.MyriadDatabase, stationId, startDateUtc.ToLocalTime, endDateUtc.ToLocalTime, mediaId, artists, True, Nothing, True)
            If Not readResults Then
                Return New ObjectResult(Of ScheduledLogHistoryResult)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemHistoryAndWarningsCouldNotBeReadText)
            End If

            ' The requested mediaId is echoed back as given, so a range read without an item
            ' returns 0 or a negative value.
            Dim result As New ScheduledLogHistoryResult With {.MediaId = mediaId, .StationId = stationId}
            If detailed.RulesResults IsNot Nothing Then
                result.RuleResults = detailed.RulesResults.ToList
            End If
            result.ScheduledLogHistory = detailed.ScheduledLogHistory

            Return New ObjectResult(Of ScheduledLogHistoryResult)(result)
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of ScheduledLogHistoryResult)(ex)
        Finally
            ExitMethod2(DebugMode.Remote, "")
        End Try
    End Function

    Public Async Function ReadScheduledLogHistoryWithParams(ByVal stationId As Integer, ByVal params As ReadScheduledLogHistoryParams) As Task(Of ObjectResult(Of ScheduledLogHistoryResult)) Implements IScheduleSr.ReadScheduledLogHistoryWithParams
        ' The null-conditional access lets logging run with empty values before params is checked
        ' for Nothing.
        EnterMethod2(DebugMode.Remote, $"mediaId: {params?.MediaId}, stationId:{stationId}, startDateUtc:{params?.StartDateUtc}, endDateUtc:{params?.EndDateUtc}")
        Try

            Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' This check comes after the connection lookup, so UpdateMessageReceivedDate has
            ' already been called on the connection even when params is missing.
            If params Is Nothing Then Return New ObjectResult(Of ScheduledLogHistoryResult)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParametersSuppliedText)

            'defaults
            Dim media As MediaItem = Nothing
            If params.MediaId > 0 Then
                media = conn.ServiceInstance.ReadMediaItem(params.MediaId, MediaItemAdditionalInfoEnum.None, True, True)
            End If

            Dim viewmodel = New MediaItemViewModel(media, False)
            Dim detailed As New MediaItemInfoViewModel(viewmodel, 0)
            ' Each filter comes from params, so here the client controls whether only good-status
            ' items are read.
            Dim readResults = Await detailed.ReadScheduledLogHistoryAsync(conn.MyriadDatabase, stationId, params.StartDateUtc.ToLocalTime, params.EndDateUtc.ToLocalTime, params.MediaId, params.Artists, params.OnlyGoodStatusItems, Nothing, True)
            If Not readResults Then
                Return New ObjectResult(Of ScheduledLogHistoryResult)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemHistoryAndWarningsCouldNotBeReadText)
            End If

            Dim result As New ScheduledLogHistoryResult With {.MediaId = params.MediaId, .StationId = stationId}
            If detailed.RulesResults IsNot Nothing Then
                result.RuleResults = detailed.RulesResults.ToList
            End If
            result.ScheduledLogHistory = detailed.ScheduledLogHistory

            Return New ObjectResult(Of ScheduledLogHistoryResult)(result)
        Catch ex As Exception
            ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of ScheduledLogHistoryResult)(ex)
        Finally
            ExitMethod2(DebugMode.Remote, "")
        End Try
    End Function



#End Region


End Class
