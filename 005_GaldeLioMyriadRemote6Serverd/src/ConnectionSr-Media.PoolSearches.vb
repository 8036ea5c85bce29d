' Serves media-pool searches and preview links to remote SignalR clients by forwarding each call
' to the database layer of the caller's RemoteConnection. Each method finds that connection from
' the hub context's connection id, marks it active, then awaits the matching asynchronous query
' and returns its result unchanged. Any exception comes back to the client inside a result object
' rather than being thrown, and debug exit is logged in Finally on every path.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of Core.ICallbackSr)

    Public Async Function RequestPoolLatestTracksByDatePaged(startDate As Date?, page As Integer?, count As Integer?) As Task(Of ObjectResult(Of List(Of MyriadDatabaseCore6.PromoOnly.TrackDay))) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.RequestPoolLatestTracksByDatePaged
        _DEBUG.EnterMethod()
        Try
            ' The lookup must come before the timestamp update and the query, since both act on
            ' the connection it returns; if the lookup fails, the Catch below handles it.
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate() 'requesting data from the database counts as a received message on the connection
            Return Await connection.MyriadDatabase.Media.RequestPoolLatestTracksByDatePagedAsync(startDate, page, count)
        Catch ex As Exception
            _DEBUG.ReportError(Nothing, "couldn't find connection", ex)
            Return New ObjectResult(Of List(Of MyriadDatabaseCore6.PromoOnly.TrackDay))(ex)
        Finally
            _DEBUG.ExitMethod()
        End Try
    End Function


    Public Async Function RequestPoolQuickSearch(query As String, params As MyriadDatabaseCore6.MyriadMedia.PoolSearchParams) As Task(Of ObjectResult(Of MyriadDatabaseCore6.PromoOnly.QuickSearchResponse)) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.RequestPoolQuickSearch
        _DEBUG.EnterMethod()
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate() 'requesting data from the database counts as a received message on the connection
            Return Await connection.MyriadDatabase.Media.RequestPoolQuickSearchAsync(query, params)
        Catch ex As Exception
            _DEBUG.ReportError(Nothing, "couldn't find connection", ex)
            Return New ObjectResult(Of MyriadDatabaseCore6.PromoOnly.QuickSearchResponse)(ex)
        Finally
            _DEBUG.ExitMethod()
        End Try
    End Function

    Public Async Function RequestPoolPreviewUrl(titleId As Long) As Task(Of StringResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.RequestPoolPreviewUrl
        _DEBUG.EnterMethod()
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate() 'requesting Pool data from the database counts as a received message on the connection
            ' CInt narrows the Long title id, so a value beyond Integer range, such as 3000000000,
            ' throws OverflowException, which the Catch turns into a failed StringResult.
            Return Await connection.MyriadDatabase.Media.GetPoolPreviewUrlAsync(CInt(titleId))
        Catch ex As Exception
            _DEBUG.ReportError(Nothing, "couldn't find connection", ex)
            ' The string value is Nothing here, so the caller gets only the exception.
            Return New StringResult(Nothing, ex)
        Finally
            _DEBUG.ExitMethod()
        End Try
    End Function

End Class
