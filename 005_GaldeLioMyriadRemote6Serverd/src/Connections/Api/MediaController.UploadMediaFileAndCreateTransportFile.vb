' Two POST endpoints handle media transfers for a remote session. Upload resolves the session,
' checks the media id and storage space, and registers a transfer. It then streams the request
' body into a temp file through a progress-reporting stream and hands that file to
' FinaliseUploadedMediaFile with the transfer marked Converting. Transport-file creation reuses a
' cached render whose timestamp matches the item, or a running conversion for the same user, item
' and timestamp. Otherwise it starts a background conversion and returns the new GUID with Idle
' status.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Threading
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6.Exports
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadRemote6.Core.ConversionManager

Namespace Connections.Api

  Partial Public Class MediaController
    Inherits ApiController

    ' Upload a Media File
    ' The RES will then convert the uploaded file to the primary audio format if required.
    ' Because Content-Length is used in the request, the progress is based on received bytes, not decoded bytes.

    <HttpPost>
    <ApiExplorerSettings(IgnoreApi:=True)>
    Public Async Function UploadMediaFile(<FromUri> sessionId As String, <FromUri> mediaId As Integer, <FromUri> format As TransferFileFormatEnum) As Task(Of ObjectResult(Of UploadMediaFileResult))
      DMSG("UploadMediaFile")

      Dim rc As RemoteConnection = Nothing
      Dim result As New UploadMediaFileResult
      Dim progress As ReadWriteProgressStream = Nothing

      ' The id check runs before the session lookup, so a bad id gets 400 Bad Request even when
      ' the session is also unknown.
      If mediaId <= 0 Then Throw New _
      HttpResponseException(New HttpResponseMessage(HttpStatusCode.BadRequest) With {.Content = New StringContent(My.Resources.MediaResources.MissingOrInvalidMediaIdText)})

      ' Any exception while resolving the session or updating its received date becomes 401
      ' Unauthorized, and the original exception is dropped.
      Try
        rc = RemoteConnectionManager.GetFromSessionId(sessionId)
        rc.UpdateMessageReceivedDate()
      Catch ex As Exception
        DMSGX($"No remote connection for Session Id {sessionId}")
        Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Unauthorized) With {.Content = New StringContent(GeneralResources.NotAuthenticatedText)})
      End Try

      If Not rc.MyriadDatabase.Media.IsMediaIdValid(mediaId) Then Throw New _
        HttpResponseException(New HttpResponseMessage(HttpStatusCode.BadRequest) With {.Content = New StringContent(String.Format(DatabaseResources.InvalidMediaIDParenthesesText, mediaId.ToInvariantString))})

      ' Lack of storage is returned as a normal result carrying FailMessage rather than as an HTTP
      ' error, and no transfer is registered.
      If Not Await rc.MyriadDatabase.Media.CheckHasAvailableMediaStorageAsync Then
        DMSGX($"No available Media Storage")
        Return New ObjectResult(Of UploadMediaFileResult) With {.FailMessage = GeneralResources.CannotUploadContentNoAvailableSpaceErrorText}
      End If

      rc.AddToLog(String.Format(RemoteResources.UploadingMediaFileToMediaIdValueText, mediaId), AppLogItemStruct.SourceTypeEnum.Event, RemoteLogging.LoggingLevelEnum.Low)

      ' The transfer is registered as Transferring, and it moves to Converting only after the body
      ' has been fully written to disk.
      Dim transferState As New RemoteFileTransferState With {.Status = RemoteFileTransferState.StatusEnum.Transferring, .Transfer = New MediaFileUpload, .MediaId = mediaId}
      transferState.Transfer.SessionId = sessionId

      DMSG("Adding file transfer")
      Await rc.AddFileTransferAsync(transferState)


      ' The delegate is kept in a variable so that the Finally block can detach the same instance
      ' it attached.
      Dim progressHandler As ReadWriteProgressStream.DisposedEventHandler = AddressOf progress_Disposed

      DMSG("Reading item filename")
      ' The destination filename is resolved for the primary audio format type before the upload
      ' starts, whatever format the client sends.
      Dim mediaFilename As String = rc.MyriadDatabase.Media.GetItemFilename(mediaId, rc.MyriadDatabase.DatabaseSettings.Media.PrimaryAudioFormat.FormatType)

      ' The format only picks the temp file extension: Opus gives ".opus", Mp3 gives ".mp3", and
      ' any other value falls back to ".wav".
      Dim fileExt As String = ".wav"
      Select Case format
        Case TransferFileFormatEnum.Opus
          fileExt = ".opus"
        Case TransferFileFormatEnum.Mp3
          fileExt = ".mp3"
      End Select

      progress = Nothing
      Dim tempFilename As String

      Try

        DMSG("Getting temp filename")
        tempFilename = GetTempFilename(IO.Path.GetTempPath, fileExt)

        DMSG($"Temp filename: {tempFilename}")

        DMSG("Setting state to converting")
        ' Both streams are disposed when the Using block ends, so the temp file is closed before
        ' finalisation reads it.
        Using staging As IO.Stream = Await Request.Content.ReadAsStreamAsync,
                output As New IO.FileStream(tempFilename, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, GetStagingReceiveBufferSize)

          ' The progress stream wraps the temp file output and takes the request's Content-Length
          ' as its expected total.
          progress = New ReadWriteProgressStream(output, True, CInt(Request.Content.Headers.ContentLength))
          AddHandler progress.WriteProgress, AddressOf HandleWriteProgress
          AddHandler progress.Disposed, progressHandler

          ' Copying through the wrapper rather than straight to the file is what raises
          ' WriteProgress as the bytes arrive.
          Await staging.CopyToAsync(progress)
          DMSG($"Total Bytes Read: {progress.Length}. Finalising upload")
        End Using

        Await Task.Delay(250)

        ' Transfer a stream-based file (if possible) for migration into the Media Library.
        Await rc.SetTransferStatusAsync(transferState, RemoteFileTransferState.StatusEnum.Converting)
        ' Finalisation gets the temp file, the destination filename, the format and the raw header
        ' length. The levels it returns become MediaItemsLevel in the success result.
        Dim liveItemLevels As MediaItemLevels = Await FinaliseUploadedMediaFile(rc,
                                                                                transferState,
                                                                                tempFilename,
                                                                                mediaFilename,
                                                                                mediaId,
                                                                                sessionId,
                                                                                format,
                                                                                Request.Content.Headers.ContentLength)

        ' The counter lives on the shared connection, which concurrent requests may update, so it
        ' is incremented atomically.
        Interlocked.Increment(rc.UploadedFileCount)

        Return New ObjectResult(Of UploadMediaFileResult)(New UploadMediaFileResult With {.Success = True,
                                                                                          .MediaItemsLevel = liveItemLevels})

      Catch ex As Exception
        ' A failure anywhere in staging or finalisation is logged at Medium level and sent back as
        ' 500 with the exception message.
        rc.AddToLog(String.Format(RemoteResources.UploadOfMediaFileValueFailedText, mediaId.ToInvariantString, ex.Message), AppLogItemStruct.SourceTypeEnum.Event, RemoteLogging.LoggingLevelEnum.Medium)
        Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {.Content = New StringContent(ex.Message)})
      Finally
        ' The progress stream is disposed again here so that it is released on every path. The
        ' handler is removed only after Dispose, so progress_Disposed can still observe that call.
        If progress IsNot Nothing Then
          progress.Dispose()
          RemoveHandler progress.Disposed, progressHandler
        End If
        DMSGX()
      End Try

    End Function

    <HttpPost>
    <ApiExplorerSettings(IgnoreApi:=True)>
    Public Async Function CreateTransportFile(sessionId As String, mediaId As Integer, <FromBody> params As MyriadMedia.ExportTransportFileParams) As Task(Of ObjectResult(Of ConversionProgress))

      Dim rc As RemoteConnection = Nothing

      Try
        rc = RemoteConnectionManager.GetFromSessionId(sessionId)
        rc.UpdateMessageReceivedDate()
      Catch ex As Exception
        Return New ObjectResult(Of ConversionProgress)(Nothing, GeneralResources.NotAuthenticatedText)
      End Try

      If mediaId <= 0 Then Return New ObjectResult(Of ConversionProgress)(Nothing, My.Resources.MediaResources.MissingOrInvalidMediaIdText)

      Dim requestGuid As Guid

      Try
        Dim item As Common6.ObjectResult(Of MediaItem) = Await rc.MyriadDatabase.Media.ReadItemAsync(mediaId)
        ' A missing item ends the request with the read's failure or exception message.
        If item.Result Is Nothing Then Return New ObjectResult(Of ConversionProgress)(Nothing, item.FailOrExceptionMessage())
        Dim lastModified As Date = item.Result.LastModifiedDateTime

        'Look for pre-rendered item. Must check that timestamp matches the one for the media item.
        Dim entry As RESCacheEntry = RESFileCache.GetItemByMediaId(mediaId, RESCacheEntry.CacheEntryTypeEnum.TransportFile)
        If entry IsNot Nothing Then
          ' A cache hit needs an exact timestamp match. It refreshes the entry's last-used time
          ' and reports the cached GUID as Complete at 100, while a mismatch purges the entry and
          ' falls through to a fresh render.
          If entry.ItemLastModifiedUtc = lastModified Then
            entry.UpdateLastUsed()
            Return New ObjectResult(Of ConversionProgress)(New ConversionProgress With {.GUID = entry.RequestGuid, .Progress = 100, .Status = ConversionStatusEnum.Complete})
          Else
            'Purge the file and perform a new prerender
            RESFileCache.Purge(mediaId, lastModified)
          End If
        End If

        'See if media is already being rendered and return data (GUID) from that if it is.
        Dim res As ConversionProgress = Items.
          Where(Function(i) i.Value.Matches(rc.MyriadUser.LoginName, mediaId, lastModified)).
          Select(Function(values) values.Value).FirstOrDefault

        ' A matching conversion is reused only while InProgress, so a matching entry in any other
        ' status leads to a new render.
        If res IsNot Nothing AndAlso res.Status = ConversionStatusEnum.InProgress Then
          Return New ObjectResult(Of ConversionProgress)(res)
        End If

        'Otherwise start a new render task.
        requestGuid = Guid.NewGuid
        ' The conversion is started without awaiting it, so this call returns at once and this Try
        ' block does not catch any failure inside AddNewConversionProcess.
        Call Task.Run(Function() AddNewConversionProcess(requestGuid, rc, mediaId, lastModified, params))
        Return New ObjectResult(Of ConversionProgress)(New ConversionProgress With {.GUID = requestGuid, .Status = ConversionStatusEnum.Idle})


      Catch ex As Exception
        ' The rc variable is set here because a failed session lookup has already returned.
        DMSG($"{rc.MyriadUser.LoginName}: creation of Transport File for Media Id {mediaId.ToInvariantString}: {ex.Message}")
        Return New ObjectResult(Of ConversionProgress)(Nothing, String.Format(RemoteResources.ErrorOccurredCreatingTransportFileValueText, ex.GetType.Name))
      End Try

    End Function

  End Class

End Namespace
