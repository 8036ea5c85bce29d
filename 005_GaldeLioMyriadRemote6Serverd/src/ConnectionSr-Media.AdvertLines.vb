' Serves the advert requests of a SignalR client: reading advert lines, the adverts display and
' advertisers, and writing advert lines. Each method first finds the caller's RemoteConnection
' from the SignalR connection id and records that a message arrived. It then hands the work to
' that connection's advert storage and wraps the outcome, or any exception, in a result object for
' the client. Writes must pass a station-level remote-editing check and a per-item permission
' check, and the media item must exist, before storage is touched.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Adverts
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IMediaSr

#Region "IMediaSr"

#Region "Adverts"

#Region "Adverts Lines"

    ''' <summary>
    ''' The media id and optional station id go straight to storage. An exception from any step is
    ''' caught and sent back inside the result, so the client gets a failed ObjectResult and does
    ''' not see an error from the hub.
    ''' </summary>
    Public Async Function ReadAllAdvertLines(mediaId As Integer, stationId As Integer?) As Task(Of ObjectResult(Of List(Of AdvertLine))) Implements IMediaSr.ReadAllAdvertLines
        DebugMode.EnterMethod(DebugMode, "mediaId:" & CStr(mediaId))

        Try

            ' This lookup must come first, because every later call uses this connection's
            ' database and user.
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim readTask = connection.MyriadDatabase.AdvertsStorage.ReadAllAdvertLinesAsync(mediaId, stationId, True)
            Dim result = Await readTask
            DebugMode.Append(DebugMode, $"Result: {If(result Is Nothing, "nothing", result.ToString)}")

            Return New ObjectResult(Of List(Of AdvertLine))(result)
        Catch e As Exception
            ' The same message is logged whichever step threw, so the exception passed alongside
            ' it is what tells the failures apart.
            ReportError(Nothing, "couldn't find connection", e)
            Return New ObjectResult(Of List(Of AdvertLine))(e)
        Finally
            DebugMode.ExitMethod(DebugMode)
        End Try

    End Function

    Public Async Function ReadAdvertsDisplay(ByVal params As ReadAdvertsParams) As Task(Of ObjectResult(Of List(Of AdvertViewModel))) Implements IMediaSr.ReadAdvertsDisplay
        DebugMode.EnterMethod(DebugMode)
        Try

            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' The station comes from the caller's connection rather than from the client's
            ' parameters, and the third argument is left as Nothing.
            Dim readTask = connection.MyriadDatabase.AdvertsStorage.ReadAdvertsDisplayAsync(connection.StationId, params, Nothing, True)
            Dim result = Await readTask
            DebugMode.Append(DebugMode, $"Result: {If(result Is Nothing, "nothing", result.ToString)}")

            Return New ObjectResult(Of List(Of AdvertViewModel))(result)
        Catch e As Exception
            ReportError(Nothing, "couldn't find connection", e)
            Return New ObjectResult(Of List(Of AdvertViewModel))(e)
        Finally
            DebugMode.ExitMethod(DebugMode)
        End Try

    End Function

    Public Async Function ReadAllAdvertisers() As Task(Of ObjectResult(Of List(Of Advertiser))) Implements IMediaSr.ReadAllAdvertisers
        DebugMode.EnterMethod(DebugMode)
        Try
            Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            Dim result = Await connection.MyriadDatabase.AdvertsStorage.ReadAllAdvertisersAsync()
            DebugMode.Append(DebugMode, $"Result: {If(result Is Nothing, "nothing", result.ToString)}")
            ' Storage already returns an ObjectResult here, so it is passed back as it is instead
            ' of being wrapped again.
            Return result
        Catch e As Exception
            ReportError(Nothing, "couldn't find connection", e)
            Return New ObjectResult(Of List(Of Advertiser))(e)
        Finally
            DebugMode.ExitMethod(DebugMode)
        End Try

    End Function

    ''' <summary>
    ''' The three gates run in order: station remote editing, then permission on this media id, then
    ''' the item's existence. Each rejection returns False with a user-facing message, and only the
    ''' first two also write to the connection log.
    ''' </summary>
    Public Async Function WriteAdvertLines(mediaId As Integer, lines As List(Of AdvertLine)) As Task(Of BooleanResult) Implements IMediaSr.WriteAdvertLines
        ' Disposing the tracker at the end of the Using block closes the trace on every return
        ' path, including early rejections and the Catch.
        Using mt = DebugMode.GetMethodTracker(DebugMode)
            Try
                Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                connection.UpdateMessageReceivedDate()
                If Not connection.CanRemoteEditMedia Then
                    connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedWriteAdvertLinesaMediaEditingNotEnabledForStationText, mediaId))
                    Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
                ElseIf Not DbCoreShared.CanEditMediaItem(mediaId, connection.MyriadUser, True) Then
                    connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedWriteAdvertLinesForMediaNoPermissionsToWriteToItemText, mediaId))
                    Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToSaveTheMediaItemValueText, mediaId))

                Else
                    connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.WriteAdvertItemLinesValueText, mediaId), AppLogItemStruct.SourceTypeEnum.NormalOrDefault, Core.RemoteLogging.LoggingLevelEnum.Information)

                    ' The write takes the loaded item rather than its id, so a missing item is
                    ' rejected here before storage is called.
                    Dim mediaItem = connection.MyriadDatabase.Media.ReadItem(mediaId, True)
                    If mediaItem Is Nothing Then
                        DebugMode.Append(DebugMode, $"Media not found '{mediaId}'")
                        Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemCouldNotBeFoundText)

                    End If
                    Dim result = Await connection.MyriadDatabase.AdvertsStorage.WriteAdvertLinesAsync(mediaItem, lines, True)
                    ' The metric is recorded whenever the write finishes without throwing, whether
                    ' storage reported success or failure.
                    _Metrics.TrackEvent("WriteAdvertLines")
                    Return New BooleanResult(result)

                End If

            Catch e As Exception
                ReportError(Nothing, "couldn't find connection", e)
                ' The exception travels back inside a False BooleanResult instead of being
                ' rethrown.
                Return New BooleanResult(False, e)
            End Try
        End Using

    End Function

#End Region

#End Region

#End Region

End Class
