' Moves a received upload into its final media store location, converting it first unless both the
' store format and the upload are Ogg Opus, and builds trimmed or full preview files of stored
' media. FinaliseUploadedMediaFile checks and clears the target, places the audio, records the
' import on the connection, removes temporary files, marks the transfer complete, reports a
' metrics event and may queue voice link processing. CreatePreviewFileAsync works out trim points
' from the item's intro or extro markers and runs the preview creator. While it runs, it keeps a
' ConversionManager entry and, when a connection is given, a connection transfer entry in step
' with that work.
Imports System.Net.Http
Imports System.Threading
Imports System.Web.Http
Imports System.Web.Http.Description
Imports GaldeLio.Common6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.DataLocations
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.Media.Previews
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.Connections
Imports Newtonsoft.Json

Namespace Connections.Api

    Partial Public Class MediaController
        Inherits System.Web.Http.ApiController

#Region "Upload"
        ''' <summary>
        ''' Finalises the processing of the uploaded media file.
        ''' </summary>
        ''' <param name="conn">The connection.</param>
        ''' <param name="transferState">State of the transfer.</param>
        ''' <param name="uploadedFile">The uploaded file to convert.</param>
        ''' <param name="finalPath">The final path for the file.</param>
        ''' <param name="mediaId">The media item.</param>
        ''' <returns>The levels of the imported media.</returns>
        ''' <exception cref="Exception"></exception>
        Private Shared Async Function FinaliseUploadedMediaFile(ByVal conn As RemoteConnection, ByVal transferState As RemoteFileTransferState, ByVal uploadedFile As String, ByVal finalPath As String, ByVal mediaId As Integer, ByVal sessionId As String, ByVal format As TransferFormatEnum, ByVal contentLength As Long) As Task(Of MediaItemLevels)

            ' Logs the transfer title, so transferState and its MediaTitle must be non-null before
            ' any other check runs.
            Debug.EnterMethod2(DebugMode.CumulativeTiming, $"transferState Media Title: {transferState.MediaTitle.ToString()}, uploadedFile: {uploadedFile}, finalPath: {finalPath}", NameOf(FinaliseUploadedMediaFile))

            ' The received file is a precondition; without it nothing is logged to the connection
            ' and no existing target is touched.
            If Not My.Computer.FileSystem.FileExists(uploadedFile) Then
                Throw New IO.FileNotFoundException(My.Resources.RemoteResources.UploadedFileWasNotFoundText)
            End If

            Dim sw As Stopwatch = Stopwatch.StartNew()
            Dim startTimeUTC As DateTime = DateTime.UtcNow

            Debug.Append2(Debug.DebugMode, "Adding entry to Log")
            conn.AddToLog(String.Format(My.Resources.RemoteResources.FinalisingUploadedMediaFileValueText, mediaId.ToInvariantString()), AppLogItemStruct.SourceTypeEnum.File)

            ' IO.File.Copy is called later without overwrite and throws if the destination exists,
            ' so an older file at finalPath is removed first. A failure here stops the whole
            ' import.
            If CheckFileExists(finalPath) Then
                Try
                    GeneralEx.DFSDelete(finalPath)
                Catch ex As Exception
                    Debug.AppendException2(ex)
                    conn.AddToLog(String.Format(My.Resources.RemoteResources.RemovingExistingMediaFileToReplaceWithNewRecordingErrorText, finalPath, ex.Message), AppLogItemStruct.SourceTypeEnum.File, RemoteLogging.LoggingLevelEnum.Normal)
                    Throw New Exception(ex.Message, ex)
                End Try
            End If

            ' Starts with no levels summary; it is filled only where a level scan runs and
            ' succeeds.
            Dim result As New MediaItemLevels

            'The directory Store folder to the database type.

            Dim curFormat = conn.MyriadDatabase.DatabaseSettings.Media.PrimaryAudioFormat

            ' Stays empty on the direct Opus copy path, which is how the temp cleanup further down
            ' knows there is nothing to delete.
            Dim tempWorkingFile As String = ""       'if we need to convert the file to Store a final format then we store that destination file here.

            ' Direct copy needs both conditions: the configured primary format is Ogg Opus and the
            ' upload's extension maps to Ogg Opus. For example, a .wav upload into an Opus store
            ' takes the conversion branch.
            If curFormat.FormatType = AudioFormat.FormatTypeEnum.OggOpus AndAlso GetAudioFormatTypeFromFileExtension(uploadedFile) = AudioFormat.FormatTypeEnum.OggOpus Then
                'we can just copy the file from here, minimal processing required.
                'Bug 4828
                Try
                    conn.AddToLog(String.Format(My.Resources.RemoteResources.CopyingItemToValueText, uploadedFile, finalPath))
                    IO.File.Copy(uploadedFile, finalPath)
                Catch ex As Exception
                    conn.AddToLog(String.Format(My.Resources.RemoteResources.ErrorCopyingItemToValueErrorText, uploadedFile, finalPath, ex.Message))
                    Throw New Exception(String.Format(My.Resources.RemoteResources.FailedToCopyFileToMediaWallErrorText, ex.ToString), ex)
                End Try

                ' Levels are only gathered when media is not permanently processed during import;
                ' otherwise result keeps an empty summary.
                If conn.MyriadDatabase.DatabaseSettings.Media.PermanentlyProcessMediaDuringImport = False Then
                    'read the file to get any levels present.
                    Dim scan As New ScanFileForLevels
                    ' The threshold passed is 0.5 percent expressed in decibels. The result is
                    ' used only when Result is True; a Nothing result or a failed scan leaves the
                    ' summary unset without raising an error.
                    Dim scanResult = scan.ScanFile(finalPath, MultimediaApi.ConvertPercentageToDecibels(0.5)) 'we don't want to trim silence here as we use these values for fading.
                    If scanResult?.Result = True Then
                        result.LevelsSummary = scan.Levels
                    End If
                End If
            Else
                ' The temporary target takes the extension of the store format, so the converter
                ' writes the format the media store expects.
                Dim tempFilename As String = GetTempFilename(GetAudioFileExtension(curFormat.FormatType))

                ' The converter is disposed at the end of the Using block, before the converted
                ' file is copied, so any handles it held on the temp file are released first.
                Using copyAudioFile As New CopyAudioFileNAudio(False)
                    Dim copyParams As New CopyAudioFileParams
                    copyParams.DestinationFormat = curFormat
                    ' Level scanning is requested from the converter under the same setting as the
                    ' scan on the direct copy path.
                    If conn.MyriadDatabase.DatabaseSettings.Media.PermanentlyProcessMediaDuringImport = False Then
                        copyAudioFile.ScanForLevelSummary = True 'we want to scan for a levels summary of the new file,
                    End If

                    Dim res As CopyResultEnum
                    res = copyAudioFile.CopyAudioFile(uploadedFile, tempFilename, copyParams)

                    ' Any non-success result removes the partial temp file. A failed delete is
                    ' only traced, so the conversion error, with the result name in its text, is
                    ' what propagates.
                    If res <> CopyResultEnum.Success Then
                        Try
                            IO.File.Delete(tempFilename)
                        Catch exDel As Exception
                            Debug.AppendException2(exDel)
                        End Try
                        Throw New Exception(String.Format(My.Resources.RemoteResources.FailedToConvertFileToMediaWallFormatErrorText, res.ToString))
                    End If

                    ' Read only after a successful conversion. Keeping the temp path lets the
                    ' cleanup step after the copy remove it.
                    result.LevelsSummary = copyAudioFile.LevelsSummary

                    tempWorkingFile = tempFilename
                End Using

                ' On a copy failure the converted temp file is removed here, because the exception
                ' skips the later cleanup.
                Try
                    conn.AddToLog(String.Format(My.Resources.RemoteResources.CopyingItemToValueText, tempWorkingFile, finalPath))
                    IO.File.Copy(tempWorkingFile, finalPath)
                Catch ex As Exception
                    conn.AddToLog(String.Format(My.Resources.RemoteResources.ErrorCopyingItemToValueErrorText, tempWorkingFile, finalPath, ex.Message))
                    Try
                        IO.File.Delete(tempWorkingFile)
                    Catch exDel As Exception
                        Debug.AppendException2(exDel)
                    End Try
                    Throw New Exception(String.Format(My.Resources.RemoteResources.FailedToCopyConvertedFileToMediaWallFormatErrorText, ex.ToString), ex)
                End Try
            End If

            ' Recorded only after the audio is in place at finalPath; every earlier failure throws
            ' before this point.
            conn.LastSuccessfulImportMediaId = mediaId
            conn.LastSuccessfulImportDateUtc = Now.ToUniversalTime()

            Dim enableVoiceLinkProcessing As Boolean = False

            ' Voice link processing is decided here but only queued at the very end, after the
            ' transfer is reported complete. It needs the server setting enabled, a non-Opus store
            ' format and the configured processing file present on disk.
            If My.Application.RemoteEditServerSettings.VoiceLinkProcessingIsEnabled Then
                'check to see whether this format is supported as we cannot process Opus files.
                If curFormat.FormatType = AudioFormat.FormatTypeEnum.OggOpus Then
                    conn.AddToLog($"Voice Track Processing: Skipped for {transferState.MediaId} as Media Items stored in Opus format cannot be processed.", AppLogItemStruct.SourceTypeEnum.File, RemoteLogging.LoggingLevelEnum.Normal)
                ElseIf IO.File.Exists(My.Application.RemoteEditServerSettings.VoiceLinkProcessingFile) Then
                    enableVoiceLinkProcessing = True
                Else
                    conn.AddToLog($"Voice Track Processing: File {My.Application.RemoteEditServerSettings.VoiceLinkProcessingFile} not found.", AppLogItemStruct.SourceTypeEnum.File, RemoteLogging.LoggingLevelEnum.Normal)
                End If
            End If

            ' A non-empty string compares greater than "", so this runs only when a converted temp
            ' file was produced.
            If tempWorkingFile > "" Then
                Try
                    conn.AddToLog(String.Format(My.Resources.RemoteResources.DeletingTemporaryDecodedFileValueText, tempWorkingFile))
                    GeneralEx.DFSDelete(tempWorkingFile)
                Catch ex As Exception
                    Debug.AppendException2(ex)
                    conn.AddToLog(String.Format(My.Resources.RemoteResources.DeletingTemporaryDecodedFileValueFailedErrorText, tempWorkingFile, ex.Message), AppLogItemStruct.SourceTypeEnum.File, RemoteLogging.LoggingLevelEnum.Normal)
                End Try
            End If

            ' The original upload is removed on both paths. Failures are logged and not rethrown,
            ' because the import itself has already succeeded. Exceptions thrown earlier leave the
            ' upload on disk.
            Try
                conn.AddToLog(My.Resources.RemoteResources.DeletingTemporaryReceivedFileText) 'this log message is just to indicate that we need to clean up our copy of the original uploaded file.
                GeneralEx.DFSDelete(uploadedFile)
            Catch ex As Exception
                Debug.AppendException2(ex)
                conn.AddToLog(String.Format(My.Resources.RemoteResources.DeletingTheTemporaryReceivedFileValueFailedErrorText, uploadedFile, ex.Message), AppLogItemStruct.SourceTypeEnum.File, RemoteLogging.LoggingLevelEnum.Normal)
            End Try

            ' Progress is set to 100 before the status becomes Completed, so a client never sees a
            ' completed transfer at partial progress.
            Await conn.SetTransferProgressAsync(transferState, 100)

            Await conn.SetTransferStatusAsync(transferState, RemoteFileTransferState.StatusEnum.Completed)

            conn.AddToLog(String.Format(My.Resources.RemoteResources.ImportedMediaFileToMediaIdValueText, mediaId.ToInvariantString()), AppLogItemStruct.SourceTypeEnum.File, RemoteLogging.LoggingLevelEnum.Normal)

            ' Null client software strings become "" so every entry in the metrics payload has a
            ' value.
            Dim data As New Dictionary(Of String, String) From {
                    {"sessionId", sessionId},
                    {"sessionStartUtc", CStr(conn.ConnectDateTimeUtc)},
                    {"fileFormat", format.ToString},
                    {"fileSize", CStr(contentLength)},
                    {"ConnectionHasNewsDatabase", CStr(conn.MyriadNewsDatabase IsNot Nothing)},
                    {"ConnectionType", conn.ConnectionType.ToString},
                    {"ClientSoftware", If(conn.ClientSoftware, "")},
                    {"ClientSoftwareVersionString", If(conn.ClientSoftwareVersionString, "")}
                }
            My.Application.AppMetrics.TrackEvent("RemoteEditServer.FileUploaded", data)

            ' The file handed over is the stored copy at finalPath, because the upload and the
            ' temp file have been deleted by now.
            If enableVoiceLinkProcessing = True Then
                Call AudioFileProcessor.AddFile(finalPath)
            End If

            Debug.ExitMethod2(DebugMode.CumulativeTiming, , NameOf(FinaliseUploadedMediaFile))
            ' The returned levels summary may be empty when no scan ran or the scan failed.
            Return result
        End Function

#End Region

#Region "Preview"

        ''' <summary>
        ''' Creates the preview file.
        ''' </summary>
        ''' <param name="conn">The connection.</param>
        ''' <param name="database">The database.</param>
        ''' <param name="mediaId">The media item.</param>
        ''' <param name="part">Is it the full file or part.</param>
        ''' <param name="format">The format to be returned.</param>
        ''' <returns>Task&lt;System.String&gt; The preview file name and path.</returns>
        ''' <exception cref="Exception"></exception>
        Private Async Function CreatePreviewFileAsync(ByVal conn As RemoteConnection, ByVal database As MyriadDatabase, ByVal mediaId As Integer, ByVal part As FilePartFlags, ByVal format As TransferFormatEnum) As Threading.Tasks.Task(Of String)
            ' Starts as the expected preview path, so a failed creation can still delete whatever
            ' was partly written there.
            Dim destFile As String = ""
            Debug.EnterMethod2(DebugMode.CumulativeTiming, , NameOf(CreatePreviewFileAsync))

            ' Previews are always built from the item's original location. The target name depends
            ' on media id, part and format together.
            Dim sourceFile As String = database.Media.ReadItemLocation(mediaId, LocationTypeEnum.Original)
            destFile = database.Media.GetPreviewFullFilename(mediaId, part, format)

            ' A value of -1 second means no trim at that end. Both ends stay at -1 for a full
            ' preview.
            Dim startTimeToTrim As TimeSpan = TimeSpan.FromSeconds(-1)      'we set this to the time at which the preview should start.
            Dim stopTimeToTrim As TimeSpan = TimeSpan.FromSeconds(-1)       'we set this to the time at which the preview should stop.

            ' Lets the connection show the conversion as a transfer. When conn is Nothing, it is
            ' created but never registered and no progress is forwarded.
            Dim convTransferState As New RemoteFileTransferState With {
                    .MediaId = mediaId,
                    .Status = RemoteFileTransferState.StatusEnum.Converting,
                    .Transfer = New MediaFileDownload
                }

            If conn IsNot Nothing Then
                Await conn.AddFileTransferAsync(convTransferState)

                conn.AddToLog(String.Format(My.Resources.RemoteResources.CreatingPreviewFileForMediaItemValueText, mediaId.ToInvariantString()), AppLogItemStruct.SourceTypeEnum.File, RemoteLogging.LoggingLevelEnum.Normal)
            End If

            Dim previewCreator As New PreviewAudioFileCreator()
            Dim PreviewCreatorProgressHandler As PreviewAudioFileCreator.ProgressChangedEventHandler = Nothing

            ' The same media id, part and format give the same key, so status updates, errors and
            ' the final removal all address a single ConversionManager entry.
            Dim convKey As String = ConversionManager.GetConversionKey(mediaId, part, format)

            Try
                Select Case part
                    ' Stop is the intro end plus the lead-out; intro end 12s with lead-out 3s
                    ' stops at 15s. If that passes the media length, for example a 14s item, the
                    ' stop goes back to -1 and the whole track is converted.
                    Case FilePartFlags.PreviewIntro
                        Dim itm As GaldeLio.MyriadMediaEngineCore6.MediaItem = database.Media.ReadItem(mediaId)
                        stopTimeToTrim = itm.Intro.End + database.DatabaseSettings.Media.PreviewIntroLeadOut
                        'if the stopTimeToTrim is pointing after the end of the media file then set it to -1 so the whole track is converted.
                        If stopTimeToTrim > itm.MediaLength.Length Then
                            stopTimeToTrim = TimeSpan.FromSeconds(-1)
                        End If
                    ' Start is the extro start minus the lead-in; extro at 180s with lead-in 5s
                    ' starts at 175s. A result of zero or below becomes -1, so the preview starts
                    ' at the beginning.
                    Case FilePartFlags.PreviewExtro
                        Dim itm As GaldeLio.MyriadMediaEngineCore6.MediaItem = database.Media.ReadItem(mediaId)
                        startTimeToTrim = itm.Extro.Start - database.DatabaseSettings.Media.PreviewExtroLeadIn
                        If startTimeToTrim <= TimeSpan.Zero Then
                            startTimeToTrim = TimeSpan.FromSeconds(-1)
                        End If
                    ' A full preview keeps both trim points at -1.
                    Case FilePartFlags.Preview
                End Select

                ' Marked as converting at 0 percent before any work starts, so the status is
                ' visible for the whole conversion.
                ConversionManager.SetItemStatus(convKey, 0, ConversionStatusEnum.Converting)

                If conn IsNot Nothing Then
                    ' Progress events from the creator feed the transfer state directly. The
                    ' handler is kept in a variable so the Finally block can detach the same
                    ' delegate.
                    PreviewCreatorProgressHandler = AddressOf convTransferState.ProgressUpdate
                    AddHandler previewCreator.ProgressChanged, PreviewCreatorProgressHandler
                End If

                ' Bit rate comes from the database's audio format settings for the requested
                ' transfer format.
                Dim createPreviewFileParams As New PreviewAudioFileCreator.CreatePreviewFileParams With {
                        .BitRate = database.DatabaseSettings.Media.GetAudioFormat(format).BitRate,
                        .FilePart = part,
                        .SourceFile = sourceFile,
                        .DestFile = destFile,
                        .MediaStart = startTimeToTrim,
                        .MediaEnd = stopTimeToTrim,
                        .AppTempConversionFiles = My.Application.TempConversionFiles
                    }

                ' The status change runs through the engine dispatcher, so it happens on the
                ' dispatcher's thread.
                RemoteEditEngine.Current.Dispatcher.Invoke(Sub()
                                                               convTransferState.Status = RemoteFileTransferState.StatusEnum.Converting
                                                           End Sub)

                ' destFile is replaced by the path the creator returns, which is what the caller
                ' gets back.
                destFile = previewCreator.CreatePreview(createPreviewFileParams)

                ConversionManager.SetItemStatus(convKey, 100, ConversionStatusEnum.Completed)
            Catch ex As Exception
                Debug.AppendException2(ex)

                ConversionManager.SetItemStatus(convKey, 0, ConversionStatusEnum.Canceled_Error)

                Try
                    ' Errors from deleting the partial preview are swallowed so they cannot hide
                    ' the original exception.
                    My.Computer.FileSystem.DeleteFile(destFile)
                Catch ex2 As Exception
                End Try
                Throw
            Finally
                If previewCreator IsNot Nothing Then
                    If PreviewCreatorProgressHandler IsNot Nothing Then
                        RemoveHandler previewCreator.ProgressChanged, PreviewCreatorProgressHandler
                    End If
                End If
                If conn IsNot Nothing Then
                    conn.RemoveFileTransferAsync(convTransferState)
                End If

                ConversionManager.Remove(convKey)

                Debug.ExitMethod2(DebugMode.CumulativeTiming)
            End Try

            Return destFile

        End Function

#End Region

    End Class

End Namespace
