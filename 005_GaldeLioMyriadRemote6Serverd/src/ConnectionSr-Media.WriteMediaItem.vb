Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.Extensions

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)
  Implements IMediaSr

#Region "Methods added 2017 and 2018 required for voice track system"

  ''' <summary>
  ''' Finds the lowest free media id for an item type after confirming media storage is available.
  ''' When useReservationSystem is set, calls are serialised through a shared lock with a 3000 ms
  ''' wait. If the wait times out, lockTaken stays False, the search still runs, and the Finally
  ''' block skips the release.
  ''' </summary>
  Public Async Function FindFirstAvailableMediaIdByItemType(itemType As MyriadItemTypes, isSweeper As Boolean, useReservationSystem As Boolean) As Task(Of IntegerResult) Implements IMediaSr.FindFirstAvailableMediaIdByItemType
    ___BRDebug.EnterMethod2(DebugMode.Remote, "", "FindFirstAvailableMediaIdByItemType", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 530)

    Dim lockTaken As Boolean = False
    If useReservationSystem Then
      ' WaitAsync returns True only if the lock was acquired within 3000 ms.
      lockTaken = Await _FindFirstAvailableMediaIdByItemTypeLock.WaitAsync(3000)
    End If
    Try

      Try
        Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
        rc.UpdateMessageReceivedDate()
        ' The storage check comes before the id search, so a station with no space gets the upload
        ' message and 0 without any search being made.
        Dim lic = Await rc.MyriadDatabase.Media.CheckHasAvailableMediaStorageAsync
        If Not lic Then
          ___BRDebug.ExitMethod2(DebugMode.Remote, "No available Media Storage", "FindFirstAvailableMediaIdByItemType", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 545)
          Return New IntegerResult(0, My.Resources.GeneralResources.CannotUploadContentNoAvailableSpaceErrorText)
        End If
        Dim i As Integer = rc.MyriadDatabase.Media.FindFirstAvailableIdByItemType(itemType, isSweeper, useReservationSystem, True)
        rc.AddToLog(String.Format(My.Resources.PlayoutStringResources.FindFirstAvailableMediaIdOfTypeValueText, itemType, i), AppLogItemStruct.SourceTypeEnum.SourceRES, RemoteLogging.LoggingLevelEnum.Medium)
        ' Only a positive value is a real id. A result of 0 or less returns 0 with the
        ' no-free-items message, naming the item type by its enum description.
        If i > 0 Then
          Return New IntegerResult(i)
        Else
          Return New IntegerResult(0, String.Format(My.Resources.PlayoutStringResources.NoFreeMediaItemsInTheValueRangeText, itemType.EnumDescription))
        End If
      Catch ex As Exception
        ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
        Return New IntegerResult(0, ex)
      End Try

    Finally

      ' Release runs only when this call took the lock. Any exception from Release is swallowed so
      ' the exit trace below still runs.
      If lockTaken Then
        Try
          _FindFirstAvailableMediaIdByItemTypeLock.Release()
        Catch ex As Exception

        End Try
      End If

      ___BRDebug.ExitMethod2(DebugMode.Remote, "", "FindFirstAvailableMediaIdByItemType", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 573)
    End Try
  End Function


  ''' <summary>
  ''' Writes a media item to the station database. A missing media location is first built from the
  ''' item's id and audio format, and the write always adds the DoUpdate flag to the caller's flags.
  ''' </summary>
  Public Async Function WriteMediaItem(mediaItem As MediaItem, additionalInfo As MediaItemAdditionalInfoEnum, flags As MyriadMedia.WriteMediaItemFlags) As Task(Of BooleanResult) Implements IMediaSr.WriteMediaItem
    ___BRDebug.EnterMethod2(DebugMode.Remote, "", "WriteMediaItem", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 607)
    Dim sw = Stopwatch.StartNew()
    Dim now = Date.UtcNow
    Await Task.CompletedTask
    Try
      Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()
      rc.AddToLog(String.Format(My.Resources.PlayoutStringResources.WriteMediaItemValueText, mediaItem.MediaId), AppLogItemStruct.SourceTypeEnum.SourceRES, RemoteLogging.LoggingLevelEnum.Medium)
      ' Nothing, empty or whitespace-only locations are all filled in. The item's own audio format
      ' is preferred, and the database's primary format is used only when the item has none.
      If String.IsNullOrWhiteSpace(mediaItem.MediaLocation) Then
        Dim audfmt As AudioFormat = mediaItem.AudioFormat
        If audfmt Is Nothing Then audfmt = rc.MyriadDatabase.DatabaseSettings.Media.PrimaryAudioFormat.GetCopy
        mediaItem.MediaLocation = rc.MyriadDatabase.Media.GetItemFilename(mediaItem.MediaId, audfmt.FormatType)
      End If

      ' Or keeps every flag the caller passed and adds DoUpdate.
      flags = flags Or MyriadMedia.WriteMediaItemFlags.DoUpdate
      Dim i As Boolean = rc.MyriadDatabase.Media.WriteItem(mediaItem, additionalInfo, flags)

      ' The metric is recorded whenever WriteItem returns, including when it returns False. The
      ' total length is sent as a millisecond string.
      _Metrics.TrackEvent("WriteMediaItem",
                         Metrics.GetPropertiesFromPairsArray("TotalLength", CStr(mediaItem.TotalLength.TotalMilliseconds), "itemType", mediaItem.ItemType.ToString),
                         Nothing)

      Return New BooleanResult(i)
    Catch ex As Exception
      ' Any exception, including a failed session lookup, becomes a False result carrying the
      ' exception.
      ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      Return New BooleanResult(False, ex)
    Finally
      ___BRDebug.ExitMethod2(DebugMode.Remote, "", "WriteMediaItem", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 649)
    End Try

  End Function


#End Region

End Class
