' Serves SmartInfo requests from remote clients over the SignalR hub, looked up by either a media
' item id or a log reference. Every method finds the caller's RemoteConnection from the SignalR
' connection id, marks that a message was received, and forwards the request to that connection's
' service instance. The variants that take parameters first copy the songfacts fact type and a
' non-negative artist index onto the connection's SmartInfoEngine. The other variants pass default
' parameters built with FactsTypeEnum.Industry. Both results and exceptions are wrapped in an
' ObjectResult, so an error reaches the client as a result object.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadDatabaseCore6.Songfacts
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.RES
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr,
        ISessionSr,
        IStationSr,
        IScheduleSr,
        IMediaSr,
        IDirectorySr,
        ILogSr,
        IPlayoutManager,
        IFavouritesSr,
        ICredentialsSr,
        ISecuritySr,
        IReportsSr,
        IOcpSr,
        INewsSr,
        INewsSr6,
        ITasksSr,
        IImporterGroupsSr,
        IDatabaseSr,
        IAnalysisSr,
        IVoiceTracksSr,
        IPlayHistorySr

#Region "INewsSr - Implementation"
#Region "SmartInfo"
    ''' <summary>
    ''' Lets the client choose the songfacts fact type and artist index, unlike the interface method
    ''' below, which always asks for Industry facts.
    ''' </summary>
    Public Async Function ReadSmartInfoForMediaItemWithParams(mediaId As Integer, params As SmartInfoEngine.ReadSmartInfoParams) As Task(Of ObjectResult(Of SmartInfoItem))
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' When params is Nothing, the engine state is left as it was and Nothing is forwarded
            ' to the service unchanged.
            If params IsNot Nothing Then
                conn.SmartInfoEngine.SongfactsFactType = params.SongfactsType
                ' Max clamps negative indexes to zero: ArtistIndex -3 gives 0 and ArtistIndex 2
                ' stays 2. The index is written only when the engine already holds a SmartInfo.
                If conn.SmartInfoEngine?.SmartInfo IsNot Nothing Then conn.SmartInfoEngine.SmartInfo.SelectedArtistIndex = Max(params.ArtistIndex, 0)
            End If

            Dim result = Await conn.ServiceInstance.ReadSmartInfoForMediaItemAsync(mediaId, params)
            ' Logs only whether a result came back, not its contents.
            ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {(result IsNot Nothing).ToString}")

            Return New ObjectResult(Of SmartInfoItem)(result)
        Catch ex As Exception
            ' Any exception is reported with the connection error text, including one thrown by
            ' the service call. It is then returned inside the ObjectResult instead of being
            ' rethrown to the hub.
            ___BRDebug.ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of SmartInfoItem)(ex)
        End Try
    End Function

    ''' <summary>
    ''' INewsSr6 entry point for media items. It changes no engine state and always uses the default
    ''' parameters.
    ''' </summary>
    Public Async Function ReadSmartInfoForMediaItemAsync(mediaId As Integer) As Task(Of ObjectResult(Of SmartInfoItem)) Implements INewsSr6.ReadSmartInfoForMediaItemAsync
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' Builds fresh parameters on each call, so a fact type set earlier by a parameterised
            ' call is not passed here.
            Dim result = Await conn.ServiceInstance.ReadSmartInfoForMediaItemAsync(mediaId, New SmartInfoEngine.ReadSmartInfoParams(FactsTypeEnum.Industry))
            ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {(result IsNot Nothing).ToString}")

            Return New ObjectResult(Of SmartInfoItem)(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of SmartInfoItem)(ex)
        End Try
    End Function

    ''' <summary>
    ''' INewsSr6 entry point for log items, mirroring the media item version with the default
    ''' Industry parameters.
    ''' </summary>
    Public Async Function ReadSmartInfoForLogItemAsync(logReference As Integer) As Task(Of ObjectResult(Of SmartInfoItem)) Implements INewsSr6.ReadSmartInfoForLogItemAsync
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            Dim result = Await conn.ServiceInstance.ReadSmartInfoForLogItemAsync(logReference, New SmartInfoEngine.ReadSmartInfoParams(FactsTypeEnum.Industry))
            ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {(result IsNot Nothing).ToString}")

            Return New ObjectResult(Of SmartInfoItem)(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of SmartInfoItem)(ex)
        End Try
    End Function

    Public Async Function ReadSmartInfoForLogItemWithParams(logReference As Integer, params As SmartInfoEngine.ReadSmartInfoParams) As Task(Of ObjectResult(Of SmartInfoItem))
        Try
            Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            conn.UpdateMessageReceivedDate()

            ' The index is clamped once into a local, then assigned to SelectedArtistIndex below.
            Dim artistIndex As Integer = 0
            If params IsNot Nothing Then
                artistIndex = Max(params.ArtistIndex, 0)

                conn.SmartInfoEngine.SongfactsFactType = params.SongfactsType
                If conn.SmartInfoEngine?.SmartInfo IsNot Nothing Then conn.SmartInfoEngine.SmartInfo.SelectedArtistIndex = artistIndex
            End If

            ' The original params object is forwarded, so the service receives the raw ArtistIndex
            ' even when it is negative. Only the engine copy is clamped.
            Dim result = Await conn.ServiceInstance.ReadSmartInfoForLogItemAsync(logReference, params)
            ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {(result IsNot Nothing).ToString}")

            Return New ObjectResult(Of SmartInfoItem)(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of SmartInfoItem)(ex)
        End Try
    End Function
#End Region
#End Region
End Class
