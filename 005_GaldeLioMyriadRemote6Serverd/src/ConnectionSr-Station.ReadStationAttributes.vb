' Server-side SignalR hub methods that answer a client's station-attribute queries. Each method
' finds the caller's RemoteConnection from the SignalR connection id and records message activity
' on it. It then hands the read to the connection's database or service instance. Results and
' errors both come back wrapped in an ObjectResult, so exceptions are caught here rather than
' thrown across the hub. Clients without multiple-attribute support get a default station and a
' narrower result set.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    ''' <summary>
    ''' Absent nullable parameters are sent to the database as -1. For a client without
    ''' multiple-attribute support, a missing station id falls back to the connection's own station.
    ''' That client's returned list is also cut down to category and stop-set category attributes.
    ''' Clients with support get the unfiltered list and may leave the station id null.
    ''' </summary>
    Public Async Function ReadStationAttributesAsync(ByVal stationId As Integer?, ByVal itemType As MediaItemTypes?, ByVal attributeType As Integer?) As Task(Of ObjectResult(Of List(Of StationAttribute))) Implements IStationSr.ReadStationAttributesAsync
        Dim result As List(Of StationAttribute) = Nothing
        Dim result1 As ObjectResult(Of List(Of StationAttribute))
        Dim ConnectionFound As Boolean
        Dim connection As RemoteConnection
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "")
        Try
            connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            If Not connection.ClientSupportsMultipleAttributes AndAlso stationId Is Nothing Then stationId = connection.StationId
            connection.AddToLog(My.Resources.DatabaseResources.ReadingStationAttributesText, AppLogItemStruct.SourceTypeEnum.SignalREngine, RemoteLogging.LoggingLevelEnum.Medium)
            ' Example: a multi-attribute client sends stationId Nothing, itemType Nothing and
            ' attributeType 3, so the call receives (-1, -1, 3, True).
            result = Await connection.MyriadDatabase.ReadStationAttributesAsync(stationId.GetValueOrDefault(-1), itemType.GetValueOrDefault(-1), attributeType.GetValueOrDefault(-1), True)
            If Not connection.ClientSupportsMultipleAttributes AndAlso result IsNot Nothing Then
                ' The filter runs only on a non-null list, so a Nothing from the database passes
                ' through unchanged into the ObjectResult.
                result = result.Where(Function(r As StationAttribute) (r.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category OrElse r.AttributeType = AttributeTypeInfo.AttributesTypeEnum.StopSetCategory)).ToList()
            End If
            ' The flag only reports whether the database returned a list, for the debug trace; it
            ' does not affect the result.
            ConnectionFound = result IsNot Nothing
            ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {ConnectionFound.ToString}")
            result1 = New ObjectResult(Of List(Of StationAttribute))(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' Any exception raised in the Try block is reported and returned inside the
            ' ObjectResult instead of reaching the caller as a thrown exception.
            result1 = New ObjectResult(Of List(Of StationAttribute))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "")
        End Try
        Return result1
    End Function

    ''' <summary>
    ''' A missing station id here always falls back to the connection's station, whatever the client
    ''' supports. The read goes through the connection's service instance rather than its database.
    ''' </summary>
    Public Async Function ReadActiveStationAttributesAsync(ByVal stationId As Integer?) As Task(Of ObjectResult(Of List(Of MyriadDatabaseBase.AttributeType))) Implements IStationSr.ReadActiveStationAttributesAsync
        Dim result As List(Of MyriadDatabaseBase.AttributeType) = Nothing
        Dim result1 As ObjectResult(Of List(Of MyriadDatabaseBase.AttributeType))
        Dim ConnectionFound As Boolean
        Dim connection As RemoteConnection
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "")
        Try
            connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            If stationId Is Nothing Then stationId = connection.StationId
            ' If both the argument and the connection's station are Nothing, .Value throws, and
            ' the Catch below returns that exception in the ObjectResult.
            result = Await connection.ServiceInstance.ReadActiveStationAttributesAsync(stationId.Value)
            ConnectionFound = result IsNot Nothing
            ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {ConnectionFound.ToString}")
            result1 = New ObjectResult(Of List(Of MyriadDatabaseBase.AttributeType))(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            result1 = New ObjectResult(Of List(Of MyriadDatabaseBase.AttributeType))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "")
        End Try
        Return result1
    End Function

    ''' <summary>
    ''' Packs the separate arguments into a ReadActiveChildAttributesParams and returns the
    ''' database's ObjectResult as is; only the error path builds a new one.
    ''' </summary>
    Public Async Function ReadActiveChildAttributesForParentAttributeAsync(
ByVal stationId As Integer, ByVal itemType As MediaItemTypes, ByVal parentAttributeType As Integer, ByVal parentAttributeNumber As Integer, ByVal childAttributeType As Integer) As Task(Of ObjectResult(Of List(Of Integer))) Implements IStationSr.ReadActiveChildAttributesForParentAttributeAsync
        Dim result As ObjectResult(Of List(Of Integer))
        Dim connection As RemoteConnection
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "")
        Try
            connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            result = Await connection.MyriadDatabase.ReadActiveChildAttributesForParentAttributeAsync(New ReadActiveChildAttributesParams(stationId, itemType, parentAttributeType, parentAttributeNumber, childAttributeType))
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            result = New ObjectResult(Of List(Of Integer))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Performs the same read as the method above, except that the client supplies the parameter
    ''' object directly.
    ''' </summary>
    Public Async Function ReadActiveChildAttributesForParentAttributeWithParams(ByVal params As ReadActiveChildAttributesParams) As Task(Of ObjectResult(Of List(Of Integer))) Implements IStationSr.ReadActiveChildAttributesForParentAttributeWithParams
        Dim result As ObjectResult(Of List(Of Integer))
        Dim connection As RemoteConnection
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "")
        Try
            connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            ' params is forwarded without inspection, so any validation happens in the database
            ' call.
            result = Await connection.MyriadDatabase.ReadActiveChildAttributesForParentAttributeAsync(params)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            result = New ObjectResult(Of List(Of Integer))(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "")
        End Try
        Return result
    End Function

End Class
