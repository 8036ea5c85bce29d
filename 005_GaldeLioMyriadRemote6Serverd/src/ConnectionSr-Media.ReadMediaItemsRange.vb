' Reads the media items between two media ids for the caller's session, which is found from the
' SignalR connection id. The work goes to the session's service instance. One overload uses the
' session's station and attributes station. The other lets the caller name a station, and a
' negative id falls back to the session's station. Both wrap the items, or any exception, in an
' ObjectResult.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Myriad6.Common.Database6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, MyriadTasks.ITasksSr, IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr

    ''' <summary>
    ''' Always reads for the session's current station and attributes station, passing the caller's
    ''' sequence and additional-info options through unchanged.
    ''' </summary>
    Public Async Function ReadMediaItemsRange(firstMediaId As Integer, lastMediaId As Integer, populateMissingSequences As Boolean, additionalInfo As MediaItemAdditionalInfoEnum) As Task(Of ObjectResult(Of MediaItems)) Implements IDatabaseSr.ReadMediaItemsRange
        DebugEnterMethod($"firstMediaId:{firstMediaId}, lastMediaId:{lastMediaId} ")
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            Dim results = Await connection.ServiceInstance.ReadMediaItemsRangeAsync(firstMediaId, lastMediaId, populateMissingSequences, connection.StationId, connection.AttributesStationId, additionalInfo)
            ' The service can return Nothing; the log then shows "nothing" and the Nothing result
            ' is still wrapped and returned.
            DebugAppend($"Result: {If(results Is Nothing, "nothing", results.Count)}")
            Return New ObjectResult(Of MediaItems)(results)
        Catch ex As Exception
            ReportError("couldn't find connection", ex)
            Return New ObjectResult(Of MediaItems)(ex)
        Finally
            DebugExitMethod()
        End Try
    End Function

    Public Async Function ReadMediaItemsRangeWithExtraInfo(firstMediaId As Integer, lastMediaId As Integer, populateMissingSequences As Boolean, stationId As Integer, additionalInfo As MediaItemAdditionalInfoEnum, extraInfo As MediaItemExtraInfoEnum) As Task(Of ObjectResult(Of MediaItems)) Implements IDatabaseSr.ReadMediaItemsRangeWithExtraInfo
        DebugEnterMethod($"firstMediaId:{firstMediaId}, lastMediaId:{lastMediaId} ")
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            Dim requestedStationAttributesId As Integer
            ' A negative station id means the session's station, so for example -1 uses both the
            ' session's station id and its attributes station id.
            If stationId < 0 Then
                stationId = connection.StationId
                requestedStationAttributesId = connection.AttributesStationId
            Else
                ' For an explicit station, the attributes station id is read from the database for
                ' that station, not taken from the session.
                requestedStationAttributesId = connection.MyriadDatabase.GetStationAttributesId(stationId)
            End If

            ' Unlike ReadMediaItemsRange, this call also passes the extra-info flags to the
            ' service.
            Dim results = Await connection.ServiceInstance.ReadMediaItemsRangeAsync(firstMediaId, lastMediaId, populateMissingSequences, stationId, requestedStationAttributesId, additionalInfo, extraInfo)


            DebugAppend($"Result: {If(results Is Nothing, "nothing", results.Count)}")
            Return New ObjectResult(Of MediaItems)(results)
        Catch ex As Exception
            ReportError("couldn't find connection", ex)
            Return New ObjectResult(Of MediaItems)(ex)
        Finally
            DebugExitMethod()
        End Try
    End Function

End Class
