Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr

#Region "Media"
    ''' <summary>
    ''' Search for media items with the supplied media ids
    ''' </summary>
    ''' <param name="mediaIds">The ids of the media items to read</param>
    ''' <param name="populateMissingItems">If true and media item with the supplied id doesn't exist, try to find a corresponding document or production guide item, then create an item for so it can be used immediately</param>
    ''' <returns>A list of media items with the required ids, this may or may not have the same number of items as the init id list, depending 
    ''' on if the item was found or not</returns>
    Public Async Function ReadMediaItems(mediaIds As List(Of Integer), populateMissingItems As Boolean, additionalInfo As MediaItemAdditionalInfoEnum) As Task(Of ObjectResult(Of MediaItems))

        ___BRDebug.EnterMethod2(__DebugMode, String.Format("mediaIds: {0}", If(mediaIds Is Nothing, "null", mediaIds.Count)))

        ' A Nothing list is rejected before the connection is looked up, so it is not logged
        ' against the client. An empty list still goes through to the database call.
        If mediaIds Is Nothing Then
            ' This early exit comes before the Try, so the Finally below does not run and the exit
            ' has to be logged here.
            ___BRDebug.ExitMethod2(__DebugMode, "no media ids")
            Return New ObjectResult(Of MediaItems)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoMediaIdsText)
        End If
        Try
            ' find the corresponding connection
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' The connection's activity time is updated before the read, so it is updated even if
            ' the read then fails.
            connection.UpdateMessageReceivedDate()
            Try
                connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadMediaItemsValueText, mediaIds.Count), AppLogItemStruct.SourceTypeEnum.MediaItem, LoggingLevelEnum.Extensive)

                ' ShadowCopy is always added to whatever extra detail the caller asked for, so the
                ' returned items carry it even when the client did not request it.
                Dim items = Await connection.MyriadDatabase.Media.ReadItemsAsync(mediaIds, connection.StationId, populateMissingItems, additionalInfo Or MediaItemAdditionalInfoEnum.ShadowCopy)
                ' The read may return Nothing or a result without a list. Only an existing list is
                ' sanitised.
                If items?.Result IsNot Nothing Then
                    ' sanitise images
                    For Each item In items.Result
                        ' Items are adjusted in place according to whether this client supports
                        ' multiple attributes.
                        RemoteEditEngine.SanitiseMediaItem(item, connection.ClientSupportsMultipleAttributes)
                    Next
                End If
                If items IsNot Nothing Then
                    ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {If(items.Result Is Nothing, "nothing", items.Result.Count)}")
                End If

                Return items
            Catch ex As Exception
                ' Any failure during the read is wrapped and rethrown, so it ends up in the outer
                ' handler below. The client then gets an error result instead of a hub exception.
                Throw New RemoteException(ex)
            End Try
        Catch ex As Exception
            ' This catch also receives failures from the database read and sanitising, not only a
            ' failed connection lookup.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of MediaItems)(ex)
        Finally
            ___BRDebug.ExitMethod2(__DebugMode, "")
        End Try
    End Function

    ''' <summary>
    ''' Read the modification details of the media items in the supplied id range
    ''' </summary>
    ''' <param name="startMediaId">The lowest media id to start with</param>
    ''' <param name="endMediaId">The highest media id to end with</param>
    Public Async Function ReadMediaItemsModifiedByRange(startMediaId As Integer, endMediaId As Integer) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult))) Implements IConnectionSr.ReadMediaItemsModifiedByRange
        ___BRDebug.EnterMethod2(__DebugMode, "")
        Try
            ' find the corresponding connection
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            Try
                connection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadMediaItemsModifiedText, AppLogItemStruct.SourceTypeEnum.MediaItem, LoggingLevelEnum.Extensive)

                Dim results = Await connection.MyriadDatabase.Media.ReadItemsModifiedByRangeAsync(startMediaId, endMediaId)
                If results IsNot Nothing Then
                    ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {If(results.Result Is Nothing, "nothing", results.Result.Count)}")
                End If
                Return results
            Catch ex As Exception
                ' Wrapped so the outer handler reports it and returns it as an error result.
                Throw New RemoteException(ex)
            End Try
        Catch ex As Exception
            Dim es = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of MediaItemsModifiedSinceResult))(es, ex)
        Finally
            ___BRDebug.ExitMethod2(__DebugMode, "")
        End Try
    End Function

    ''' <summary>
    ''' Read the modification details of the supplied media items
    ''' </summary>
    ''' <param name="mediaIds">Media ids of media items</param>
    Public Async Function ReadMediaItemsModified(mediaIds As List(Of Integer)) As Task(Of ObjectResult(Of List(Of MediaItemsModifiedSinceResult))) Implements IConnectionSr.ReadMediaItemsModified
        ___BRDebug.EnterMethod2(__DebugMode, "")
        Try
            ' find the corresponding connection
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            Try
                connection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadMediaItemsModifiedText, AppLogItemStruct.SourceTypeEnum.MediaItem, LoggingLevelEnum.Extensive)

                ' Unlike ReadMediaItems, a Nothing list is passed straight to the database call.
                Dim results = Await connection.MyriadDatabase.Media.ReadItemsModifiedAsync(mediaIds)
                If results IsNot Nothing Then
                    ___BRDebug.Append2(___BRDebug.DebugMode, $"Result: {If(results.Result Is Nothing, "nothing", results.Result.Count)}")
                End If
                Return results
            Catch ex As Exception
                ' Wrapped so the outer handler reports it and returns it as an error result.
                Throw New RemoteException(ex)
            End Try
        Catch ex As Exception
            Dim es = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of List(Of MediaItemsModifiedSinceResult))(es, ex)
        Finally
            ___BRDebug.ExitMethod2(__DebugMode, "")
        End Try
    End Function
#End Region

End Class
