' These SignalR hub methods let a remote client copy, move or delete media items in the Myriad
' database. Each call resolves the RemoteConnection for the current SignalR connection id, rejects
' the request if the station does not allow remote media editing, and then checks that the user
' can edit the affected item or items. Only then does it run the async database operation, log
' success or failure, track a metric and return a BooleanResult. Any exception is reported and
' returned as a false BooleanResult carrying the exception, not thrown to the client.
' DeleteMediaItem wraps its flags in DeleteItemParams and delegates to DeleteMediaItemWithParams.
#Region "Imports"
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
#End Region

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    ''' <summary>
    ''' Copy a media item to another index position
    ''' </summary>
    ''' <param name="sourceMediaId"></param>
    ''' <param name="destMediaId"></param>
    ''' <returns></returns>
    Public Async Function CopyMediaItem(sourceMediaId As Integer, destMediaId As Integer, callerReference As Double) As Task(Of BooleanResult) Implements IConnectionSr.CopyMediaItem
        ' Assigned on both the success path and in the Catch; the permission rejections return
        ' directly from inside the Try instead.
        Dim result As BooleanResult
        Try
            ' If the lookup throws, or yields Nothing so that the next member access throws,
            ' control lands in the Catch and the client gets a false result.
            Dim c As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' Refreshed before any permission check, so even a rejected copy counts as a received
            ' message for this connection.
            c.UpdateMessageReceivedDate()
            ' The station-wide gate is checked first; a rejection is logged as a Warning and
            ' returns false with a localized explanation.
            If Not c.CanRemoteEditMedia Then
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedCopyMediaEditingNotEnabledForStationText, sourceMediaId, destMediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Warning)
                Return New Common6.BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If
            ' For a copy only the destination item's edit permission is checked; the source item
            ' is not checked here.
            If Not DbCoreShared.CanEditMediaItem(destMediaId, c.MyriadUser, True) Then
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedCopyMediaUserDoesNotHavePermissionsEditDestinationItemText, sourceMediaId, destMediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Warning)
                Return New Common6.BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditDestinationMediaItemValueText, destMediaId))
            End If
            Dim b As Boolean = Await c.MyriadDatabase.Media.CopyItemAsync(sourceMediaId, destMediaId, Nothing, True)
            ' A false return from the database is not an exception, so it is logged at Normal
            ' level and the result carries no error text.
            If b Then
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CopyMediaItemValueToValueText, sourceMediaId, destMediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Normal)
            Else
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CopyMediaItemValueToValueFailedText, sourceMediaId, destMediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Normal)
            End If
            ' Tracked for both successful and failed copies, but not for requests rejected by the
            ' checks above.
            _Metrics.TrackEvent("CopyMediaItem")
            result = New Common6.BooleanResult(b)
        Catch ex As Exception
            ' The same report text is used for every exception, including database errors raised
            ' by CopyItemAsync, not only a failed connection lookup.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            result = New Common6.BooleanResult(False, ex)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Move a media item to another index position
    ''' </summary>
    ''' <param name="sourceMediaId"></param>
    ''' <param name="destMediaId"></param>
    ''' <returns></returns>
    Public Async Function MoveMediaItem(sourceMediaId As Integer, destMediaId As Integer, callerReference As Double) As Task(Of BooleanResult) Implements IConnectionSr.MoveMediaItem
        Dim result As BooleanResult
        Try
            Dim c As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' Unlike copy, the message-received date is not refreshed for a move that is rejected
            ' here.
            If Not c.CanRemoteEditMedia Then
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedMoveMediaEditingNotEnabledForStationText, sourceMediaId, destMediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Warning)
                Return New Common6.BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If
            ' A move changes both items, so the user needs edit rights on the source as well as on
            ' the destination; the source is checked first.
            If Not DbCoreShared.CanEditMediaItem(sourceMediaId, c.MyriadUser, True) Then
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedMoveMediaUserDoesNotHavePermissionsEditSourceItemText, sourceMediaId, destMediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Warning)
                Return New Common6.BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsMoveTheSourceMediaItemErrorText, sourceMediaId))
            End If
            If Not DbCoreShared.CanEditMediaItem(destMediaId, c.MyriadUser, True) Then
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedMoveMediaUserDoesNotHavePermissionsEditDestinationItemText, sourceMediaId, destMediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Warning)
                Return New Common6.BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditDestinationMediaItemValueText, destMediaId))
            End If
            ' Reached only once all three checks pass.
            c.UpdateMessageReceivedDate()
            Dim b As Boolean = Await c.MyriadDatabase.Media.MoveItemAsync(sourceMediaId, destMediaId, Nothing, True)
            If b Then
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MoveMediaValueToValueText, sourceMediaId, destMediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Normal)
            Else
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MoveMediaValueToValueFailedText, sourceMediaId, destMediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Normal)
            End If
            ' As with copy, rejected moves are not counted.
            _Metrics.TrackEvent("MoveMediaItem")
            result = New Common6.BooleanResult(b)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            result = New Common6.BooleanResult(False, ex)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Delete (Remove) a media item
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <returns></returns>
    Public Async Function DeleteMediaItem(mediaId As Integer, flags As MyriadMedia.WriteMediaItemFlags, callerReference As Double) As Task(Of BooleanResult) Implements IConnectionSr.DeleteMediaItem
        ' Builds a DeleteItemParams from the bare flags, so both entry points share the checks and
        ' logging below.
        Return Await DeleteMediaItemWithParams(mediaId, New Media.DeleteItemParams(flags), callerReference)
    End Function
    ''' <summary>
    ''' Delete (Remove) a media item
    ''' </summary>
    ''' <param name="mediaId"></param>
    ''' <returns></returns>
    Public Async Function DeleteMediaItemWithParams(mediaId As Integer, params As Media.DeleteItemParams, callerReference As Double) As Task(Of BooleanResult) Implements IConnectionSr.DeleteMediaItemWithParams
        Dim result As BooleanResult
        ' Runs outside the Try, so that a client sending null params gets default params and the
        ' flag update below cannot dereference Nothing.
        If (params Is Nothing) Then params = New Media.DeleteItemParams()
        Try
            Dim c As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            c.UpdateMessageReceivedDate()
            If Not c.CanRemoteEditMedia Then
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedDeleteRemoveMediaEditingNotEnabledForStationText, mediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Warning)
                Return New Common6.BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If
            ' Deleting needs edit permission on the item itself; the rejection message includes
            ' the media id.
            If Not DbCoreShared.CanEditMediaItem(mediaId, c.MyriadUser, True) Then
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedDeleteRemoveMediaNoWritePermissionsErrorText, mediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Warning)
                Return New Common6.BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToDeleteRemoveMediaIDValueText, mediaId))
            End If
            ' The OR keeps any flags the caller set and adds DontLogEditing, while the hub writes
            ' its own log entries. For example, no flags become just DontLogEditing, and flags
            ' that already include it are unchanged. The caller's params object is modified in
            ' place.
            params.Flags = params.Flags Or MyriadMedia.WriteMediaItemFlags.DontLogEditing
            ' Unlike copy and move, the database returns a BooleanResult, so its own failure
            ' details can reach the client.
            Dim b As BooleanResult = Await c.MyriadDatabase.Media.DeleteItemAsync(mediaId, Nothing, params)
            ' A Nothing result is treated as a failure for logging, so the check must test for
            ' Nothing before reading Result.
            If b IsNot Nothing AndAlso b.Result Then
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DeleteMediaItemValueText, mediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Normal)
            Else
                c.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DeleteMediaItemValueFailedText, mediaId), MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.SignalR, RemoteLogging.LoggingLevelEnum.Normal)
            End If
            ' For replication clients, the last media replication date is stamped with the current
            ' UTC time after every attempted delete, whether or not it succeeded. The
            ' null-conditional chain skips the stamp if the database or its settings are missing.
            If c.IsReplicationClient() Then
                ' make sure we do not update overly eager clients
                c.MyriadDatabase?.DatabaseSettings?.SetLastMediaReplicationDate(DateTime.UtcNow)
            End If
            _Metrics.TrackEvent("DeleteMediaItem")
            ' Passes the database's BooleanResult through unchanged, which may be Nothing if
            ' DeleteItemAsync returned Nothing.
            result = b
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            result = New Common6.BooleanResult(False, ex)
        End Try
        Return result
    End Function
End Class
