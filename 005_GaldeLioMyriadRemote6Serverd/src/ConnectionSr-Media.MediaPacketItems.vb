' Handles remote client requests to add, remove and retarget items in media packets, and to make
' sure a media item is in a required category. Each method first looks up the caller's connection
' from the SignalR connection id and refreshes its message-received date. It then applies the same
' three gates in the same order: logged in, station enabled for remote schedule management, and
' media item scheduling permission. A failed gate returns a result carrying a FailMessage instead
' of throwing. Otherwise the action is written to the connection's log and the database call is
' awaited, and its result is returned to the client unchanged.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Packets
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)
  Implements IConnectionSr, IMediaSr
#Region "Media Packets"

  ''' <summary>
  ''' A negative stationId stands for the caller's own station. The returned IntegerResult comes
  ''' straight from the database layer's AddItemToMediaPacketAsync.
  ''' </summary>
  Public Async Function AddItemToMediaPacket(stationId As Integer, item As MediaPacketItem) As Task(Of IntegerResult) Implements IMediaSr.AddItemToMediaPacket
    DPE()

    Try
      Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      connection.UpdateMessageReceivedDate()

      ' The null-conditional chain treats a missing user, missing permissions or missing Log
      ' permission alike as not logged in. The later permission check dereferences
      ' MyriadUser.MyriadPermissions without ?. and depends on this gate having rejected those
      ' nulls first.
      If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
        DP3("Not logged in")
        Return New IntegerResult With {.FailMessage = GeneralResources.NotLoggedInText}
      End If

      If Not connection.CanRemoteManageSchedule Then
        DP3("Does not have Manage Schedule feature")
        Return New IntegerResult With {.FailMessage = RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
      End If

      If Not connection.MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
        DP3("Doesn't have CanSetMediaItemScheduling permissions")
        Return New IntegerResult With {.FailMessage = PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingInfoCannotChangeTheDeckText}
      End If

      ' Only negative values are replaced. For example, -1 becomes connection.StationId, while 0
      ' or any positive id is passed through as given.
      If stationId < 0 Then
        stationId = connection.StationId
      End If

      ' The log entry is written before the database call, so it is recorded even if that call
      ' later fails or throws.
      connection.AddToLog(String.Format(PlayoutStringResources.AddingItemToMediaPacket1Text, item.MediaId, item.PacketReference), AppLogItemStruct.SourceTypeEnum.Play, LoggingLevelEnum.Normal)
      Return Await connection.MyriadDatabase.Media.AddItemToMediaPacketAsync(stationId, item)

    Catch ex As Exception
      ' Any exception raised inside the Try is caught here, including one thrown while resolving
      ' or updating the connection. It becomes a failed IntegerResult, so the client receives a
      ' result object and the exception does not propagate out of the hub method.
      Dim errMsg = ReportError(Nothing, PlayoutStringResources.CouldntFindUserConnectionToAddAnItemToMediaPacketText, ex, True, False)
      Return New IntegerResult(errMsg, ex)

    Finally
      ' Runs on every exit: early gate returns, the normal return and the caught-exception path.
      DPX()
    End Try
  End Function

  ''' <summary>
  ''' No station id is taken here. The packet object and mediaId are passed as they are to
  ''' RemoveItemFromMediaPacketAsync, and packet.PacketName is used only in the log text.
  ''' </summary>
  Public Async Function RemoveItemFromMediaPacket(packet As MediaPacketInfo, mediaId As Integer) As Task(Of BooleanResult) Implements IMediaSr.RemoveItemFromMediaPacket
    DPE()

    Try
      Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      connection.UpdateMessageReceivedDate()

      If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
        DP3("Not logged in")
        Return New BooleanResult With {.FailMessage = GeneralResources.NotLoggedInText}
      End If

      If Not connection.CanRemoteManageSchedule Then
        DP3("Does not have Manage Schedule feature")
        Return New BooleanResult With {.FailMessage = RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
      End If

      If Not connection.MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
        DP3("Doesn't have CanSetMediaItemScheduling permissions")
        Return New BooleanResult With {.FailMessage = PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingInfoCannotChangeTheDeckText}
      End If

      connection.AddToLog(String.Format(PlayoutStringResources.RemovingItemFromMediaPacket1Text, mediaId, packet.PacketName), AppLogItemStruct.SourceTypeEnum.Play, LoggingLevelEnum.Normal)
      ' The BooleanResult is whatever the database layer reports; this method adds no success or
      ' failure of its own.
      Return Await connection.MyriadDatabase.Media.RemoveItemFromMediaPacketAsync(packet, mediaId)

    Catch ex As Exception
      Dim errMsg = ReportError(Nothing, "couldn't find the user connection to remove an item from a media packet", ex, True, False)
      Return New BooleanResult(errMsg, ex)

    Finally
      DPX()
    End Try
  End Function

  ''' <summary>
  ''' The item carries both the packet reference and the new play target and count. It is handed
  ''' whole to the database layer, and only MediaId and PacketReference are read here, for logging.
  ''' </summary>
  Public Async Function UpdateMediaPacketItemPlayTargetAndCount(item As MediaPacketItem) As Task(Of BooleanResult) Implements IMediaSr.UpdateMediaPacketItemPlayTargetAndCount
    DPE()

    Try
      Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      connection.UpdateMessageReceivedDate()

      If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
        DP3("Not logged in")
        Return New BooleanResult With {.FailMessage = GeneralResources.NotLoggedInText}
      End If

      If Not connection.CanRemoteManageSchedule Then
        DP3("Does not have Manage Schedule feature")
        Return New BooleanResult With {.FailMessage = RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
      End If

      If Not connection.MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
        DP3("Doesn't have CanSetMediaItemScheduling permissions")
        Return New BooleanResult With {.FailMessage = PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingInfoCannotChangeTheDeckText}
      End If

      connection.AddToLog(String.Format(PlayoutStringResources.UpdatingPlayTargetForItemInMediaPacket1Text, item.MediaId, item.PacketReference), AppLogItemStruct.SourceTypeEnum.Play, LoggingLevelEnum.Normal)
      Return Await connection.MyriadDatabase.Media.UpdateMediaPacketItemPlayTargetAndCountAsync(item)

    Catch ex As Exception
      Dim errMsg = ReportError(Nothing, "couldn't find the user connection to update a media packet play target", ex, True, False)
      Return New BooleanResult(errMsg, ex)

    Finally
      DPX()
    End Try
  End Function

#End Region
#Region "Media Categories"

  ''' <summary>
  ''' Unlike the packet methods, the station id is resolved before the permission check. The order
  ''' has no effect on the outcome, because the permission check does not use stationId.
  ''' </summary>
  Public Async Function EnsureMediaItemIsCorrectCategory(item As MediaItem, stationId As Integer, requiredItemType As MediaItemTypes, requiredCategory As Integer) As Task(Of BooleanResult) Implements IMediaSr.EnsureMediaItemIsCorrectCategory
    DPE()

    Try
      Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      connection.UpdateMessageReceivedDate()

      If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
        DP3("Not logged in")
        Return New BooleanResult With {.FailMessage = GeneralResources.NotLoggedInText}
      End If

      If Not connection.CanRemoteManageSchedule Then
        DP3("Does not have Manage Schedule feature")
        Return New BooleanResult With {.FailMessage = RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
      End If

      If stationId < 0 Then
        stationId = connection.StationId
      End If

      If Not connection.MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
        DP3("Doesn't have CanSetMediaItemScheduling permissions")
        Return New BooleanResult With {.FailMessage = PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingInfoCannotChangeTheDeckText}
      End If

      ' The log text uses the resolved station id, so a negative input shows up here as the
      ' connection's own station.
      connection.AddToLog(String.Format(PlayoutStringResources.EnsuringItemInCategoryForStationText, item.MediaId, requiredCategory, stationId), AppLogItemStruct.SourceTypeEnum.Play, LoggingLevelEnum.Normal)
      Return Await connection.MyriadDatabase.Media.EnsureItemIsCorrectCategoryAsync(item, stationId, requiredItemType, requiredCategory)

    Catch ex As Exception
      ' Same conversion as the other methods: the exception is reported and returned inside a
      ' failed BooleanResult.
      Dim errMsg = ReportError(Nothing, "couldn't find the user connection to ensure a media item is in the correct category", ex, True, False)
      Return New BooleanResult(errMsg, ex)

    Finally
      DPX()
    End Try
  End Function

#End Region
End Class
