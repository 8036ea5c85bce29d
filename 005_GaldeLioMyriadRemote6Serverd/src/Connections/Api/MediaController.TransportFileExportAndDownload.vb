' Builds a media item's transport file (a zip) in the background and later streams it to a remote
' client. CreateTransportFileInternalAsync exports the media to a temporary zip and adds it to
' RESFileCache under the request guid. It reports progress and a final Ready or Fail status
' through a shared ConversionProgress entry from ConversionManager. DownloadTransportFile finds
' that cache entry by guid, streams the file and mirrors read progress into a
' RemoteFileTransferState on the connection. Disposing the stream completes the transfer, so a
' download by guid only finds a file once the export has added it to the cache.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.DataRequestResponse
Imports Newtonsoft.Json


Namespace Connections.Api

    Partial Public Class MediaController
        Inherits ApiController

#Region " Create Transport File "

        ''' <summary>
        ''' Failure has two routes: the export returns False, or it throws. Both set fail so the
        ''' Finally block marks the entry Fail at 100%. Exceptions are logged, not rethrown, so
        ''' callers learn the outcome only from the conversion status.
        ''' </summary>
        Private Async Function CreateTransportFileInternalAsync(conn As RemoteConnection, mediaId As Int32, params As MyriadMedia.ExportTransportFileParams, guid As Guid, mediaLastModified As Date) As Task
            ' The progress lambda below captures this variable, so export progress events write
            ' into whichever entry is assigned inside the Try.
            Dim conversionProgress As GaldeLio.MyriadCore6.ConversionProgress
            Dim progressHandler As Common6.ProgressClass.CurrentProgressChangedEventEventHandler = Nothing
            Dim fail As Boolean

            ' Hook into the progress of the export process
            If params.Progress IsNot Nothing Then
                ' Copies each export percentage into the shared conversion entry that clients
                ' poll.
                progressHandler = Sub(sender, e)
                                      conversionProgress.Progress = e.CurrentProgress
                                  End Sub
                AddHandler params.Progress.CurrentProgressChangedEvent, progressHandler
            End If

            Try
                ' The key depends only on mediaId, the media part flag and the RES_BWF_46 format,
                ' so repeated requests for the same media share one entry. Its GUID is overwritten
                ' with the latest request's guid.
                conversionProgress = ConversionManager.GetOrAdd(ConversionManager.GetConversionKey(mediaId, FilePartFlags.Media, TransferFormatEnum.RES_BWF_46))
                conversionProgress.GUID = guid
                conversionProgress.Status = ConversionStatusEnum.Processing
                Dim transportFileTempPath As String = GetTempFilename(My.MyWpfExtension.Application.RemoteEditServerSettings.TransportFilesDirectory, ".zip")

                ' Create the transport file
                If Not Await conn.MyriadDatabase.Media.ExportTransportFileAsync(mediaId, transportFileTempPath, params, True) Then
                    ' A False result is not an exception, so the flag is what lets Finally mark
                    ' the entry failed. Return still runs the Finally block.
                    fail = True
                    Return
                End If

                ' Now add it to the local RES file cache, this will automatically move it to the permanent location 
                RESFileCache.Add(New RESCacheEntry(mediaId, guid, transportFileTempPath, RESCacheEntry.CacheEntryTypeEnum.Exported, mediaLastModified))

                ' Progress reaches 100 before the status becomes Ready, so a poller never sees
                ' Ready with partial progress.
                conversionProgress.Progress = 100
                conversionProgress.Status = ConversionStatusEnum.Ready
            Catch ex As Exception
                fail = True
                conn.AddToLog(String.Format(RemoteResources.CreationOfTransportFileForMediaIdValueFailedText, mediaId.ToInvariantString, ex.Message), AppLogItemStruct.SourceTypeEnum.Error, RemoteLogging.LoggingLevelEnum.Error)
            Finally
                ' Both the False-return route and the exception route end up here.
                If fail Then
                    conversionProgress.Progress = 100
                    conversionProgress.Status = ConversionStatusEnum.Fail
                End If

                ' Unhook the progress events
                If params.Progress IsNot Nothing Then RemoveHandler params.Progress.CurrentProgressChangedEvent, progressHandler
            End Try
        End Function

#End Region

#Region " Download Transport File "

        ''' <summary>
        ''' Download an export file
        ''' </summary>
        <HttpGet>
        <Description.ApiExplorerSettings(IgnoreApi:=True)>
        Public Async Function DownloadTransportFile(ByVal sessionId As String, ByVal guid As String) As Task(Of HttpResponseMessage)
            ' Set only by the Catch block, and used after the Try to fail and remove the transfer
            ' state.
            Dim fail As Boolean
            Dim response As HttpResponseMessage

            Dim transferState As RemoteFileTransferState = Nothing
            Dim conn As RemoteConnection
            ' Any exception from the session lookup is treated as unauthenticated and answered
            ' with 401 and a JSON fail message.
            Try
                conn = RemoteConnectionManager.GetFromSessionId(sessionId)
                conn.UpdateMessageReceivedDate()

            Catch ex As Exception
                response = Request.CreateResponse(Net.HttpStatusCode.Unauthorized)
                response.Content = New StringContent(JsonConvert.SerializeObject(New ObjectResult(Of ConversionProgress) With {.FailMessage = My.Resources.GeneralResources.NotAuthenticatedText}))
                Return response
            End Try

            Dim sw As Stopwatch = Stopwatch.StartNew
            Dim fs As FileStream = Nothing
            Dim stream As ReadWriteProgressStream = Nothing
            Dim dataContent As StreamContent

            ' Only the first entry for the guid is used. A miss produces a 500 whose body carries
            ' a FileNotFoundException.
            Dim cacheEntry As RESCacheEntry = RESFileCache.GetItemsByGuid(guid).FirstOrDefault()

            Try
                If cacheEntry Is Nothing Then
                    response = Request.CreateResponse(Net.HttpStatusCode.InternalServerError)
                    response.Content = New StringContent(JsonConvert.SerializeObject(New ObjectResult(Of ConversionProgress) With {.Exception = New FileNotFoundException(RemoteResources.TransportFileNotFoundInCacheText)}))
                    ' Leaves fail False, so this error response is returned at the end with no
                    ' transfer-state cleanup.
                    Exit Try
                End If

                cacheEntry.UpdateLastUsed()
                Dim localFilepath As String = cacheEntry.ServerFilename
                fs = New FileStream(localFilepath, FileMode.Open, FileAccess.Read)
                ' CInt throws OverflowException for files of 2 GiB or more, and the Catch turns
                ' that into a 500 response.
                stream = New ReadWriteProgressStream(fs, False, CInt(fs.Length))
                ' The buffer size comes from the ResTransmitStreamBufferSize registry value under
                ' HKLM and defaults to 1048576 bytes (1 MiB) when the value is absent.
                Dim transportFileStreamBufferSize As Integer = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, SharedSettings.SharedHkcuRegistryKeyBase, "ResTransmitStreamBufferSize", 1048576)
                dataContent = New StreamContent(stream, transportFileStreamBufferSize)

                ' The transfer is registered as Queued, with the cache entry's media id and
                ' request guid, before any bytes are read.
                transferState = New RemoteFileTransferState With
                {
                    .MediaId = cacheEntry.MediaId,
                    .RequestGuid = cacheEntry.RequestGuid,
                    .Status = RemoteFileTransferState.StatusEnum.Queued,
                    .Transfer = New MediaFileDownload
                }
                Await conn.AddFileTransferAsync(transferState)

                ' Track progress
                Dim progressHandler As ReadWriteProgressStream.ReadProgressEventHandler = Sub(sender As Object, e As ProgressChangedEventArgs)
                                                                                             ' Skips reads that leave the whole percentage
                                                                                             ' unchanged, so a large file sends about 100 updates
                                                                                             ' rather than one per buffer. Updates are fired
                                                                                             ' without awaiting, so they do not slow the read
                                                                                             ' path and may arrive out of order.
                                                                                             If transferState.Progress = e.ProgressPercentage Then Exit Sub

                                                                                             Task.Run(Async Function()
                                                                                                          Await conn.SetTransferProgressAsync(transferState, e.ProgressPercentage)
                                                                                                      End Function)
                                                                                         End Sub
                AddHandler stream.ReadProgress, progressHandler

                ' The stream is disposed when the response content is disposed after sending,
                ' which makes this the completion signal. It marks 100% and Completed, then waits
                ' 5 seconds. After that it removes the transfer and the ConversionManager entry
                ' keyed by the request guid string.
                Dim disposeHandler As ReadWriteProgressStream.DisposedEventHandler = Sub(sender As Object, e As EventArgs)
                                                                                         Task.Run(Async Function()
                                                                                                      Await conn.SetTransferProgressAsync(transferState, 100)
                                                                                                      Await conn.SetTransferStatusAsync(transferState, RemoteFileTransferState.StatusEnum.Completed)

                                                                                                      ' Delay a few seconds before removing, to ensure progress change to 100% has been sent to client
                                                                                                      Await Task.Delay(TimeSpan.FromSeconds(5))
                                                                                                      Await conn.RemoveFileTransferAsync(transferState)
                                                                                                      ConversionManager.Remove(transferState.RequestGuid.ToString)
                                                                                                  End Function)
                                                                                     End Sub
                AddHandler stream.Disposed, disposeHandler

                ' NOTE: StreamContent automatically disposes the stream when it is disposed. This is why we cannot use a 'Using' statement
                response = Request.CreateResponse(Net.HttpStatusCode.OK)
                ' From here the response owns the stream and the file, so neither is disposed in
                ' this method on success.
                response.Content = dataContent

                ' Interlocked keeps the count correct when several downloads on one connection run
                ' at once.
                Interlocked.Increment(conn.DownloadedFileCount)

                ' Track Download usage
                Dim properties = New Dictionary(Of String, String) From {{"sessionId", conn.SessionId},
                                                                         {"sessionStartUtc", CStr(conn.ConnectDateTimeUtc)},
                                                                         {"fileSize", CStr(fs.Length)},
                                                                         {"ConnectionHasNewsDatabase", CStr(conn.MyriadNewsDatabase IsNot Nothing)}
                                                                        }

                ' Null client fields become empty strings so every property value is a string.
                properties.Add("ConnectionType", conn.ConnectionType.ToString)
                properties.Add("ClientSoftware", If(conn.ClientSoftware, ""))
                properties.Add("ClientSoftwareVersionString", If(conn.ClientSoftwareVersionString, ""))
                My.MyWpfExtension.Application.AppMetrics.TrackEvent("RemoteEditServer.TransportFileDownloaded", properties, Nothing)

                ' The success path returns inside the Try, and the stream's events handle its
                ' cleanup later.
                Return response

            Catch ex As Exception
                ' The response never took the file, so it is closed here. The client receives only
                ' the exception type name.
                fail = True
                fs?.Dispose()
                Dim result As ObjectResult(Of ConversionProgress) = New ObjectResult(Of ConversionProgress) With {.FailMessage = String.Format("({0})", ex.GetType.Name)}
                response = Request.CreateResponse(Net.HttpStatusCode.InternalServerError)
                response.Content = New StringContent(JsonConvert.SerializeObject(result))

            End Try

            ' Failed downloads are marked 100% and Failed and then removed at once, without the
            ' delay used for completed ones.
            If fail Then
                Await conn.SetTransferProgressAsync(transferState, 100)
                Await conn.SetTransferStatusAsync(transferState, RemoteFileTransferState.StatusEnum.Failed)
                Await conn.RemoveFileTransferAsync(transferState)
            End If

            ' Reached only with the cache-miss response or the error response built in the Catch
            ' block.
            Return response
        End Function

#End Region

    End Class

End Namespace
