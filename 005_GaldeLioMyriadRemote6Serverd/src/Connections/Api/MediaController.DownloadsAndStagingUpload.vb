' Serves media over the remote HTTP API in four ways: it queues a background task that builds a
' peak file, it streams a whole media file (optionally converted) or a named item from the media's
' folder to a session, and it receives an upload into a per-session staging folder. The download
' and upload actions resolve the session id to a remote connection, which then receives log
' entries, transfer or transcode state and a cancellation token for the transfer. Downloads
' collect paths, sizes and request details, then hand the response to
' DownloadHelper.ProcessRequest inside a task started with Task.Factory.StartNew. The upload
' streams the request body to disk through a progress stream whose write events report back to the
' connection. IsWithinFolder checks that request-supplied file names stay inside their folder for
' the item download and the upload.
Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.MyriadDatabase
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
Imports Microsoft.Owin
Imports System.Net.Http
Imports System.Web.Http
Imports GaldeLio.Directory6
Imports System.Security.Claims
Imports System.Web.Http.Description

Namespace Connections.Api
Partial Public Class MediaController
    Inherits ApiController


    ''' <summary>
    ''' Creates a task to generate a new peak file for the given media file
    ''' </summary>
    ''' <param name="mediaId">ID of the media file to generate the peak file for</param>
    ''' <param name="forcePeakFileScan">Set to true to force a rescan and regenation of the peak file</param>
    <HttpGet()>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
    Public Async Function CreatePeakFileByTask(mediaId As Integer, forcePeakFileScan As Boolean) As Task(Of GuidResult)
        ' The entry trace is paired with the ExitMethod2 call in the Finally block, so every path
        ' through the Try logs an exit, including the early returns.
        ___BRDebug.EnterMethod2(DebugMode.Remote, "", "CreatePeakFileByTask", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 605)

        ' Counts each call under the endpoint's own name in the shared REST counter.
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "CreatePeakFileByTask")

        Try

            ' Check the media id is valid
            If Not RemoteEditEngine.Current.InternalMyriadDatabase.IsMediaIdValid(mediaId) Then
                ' This exit trace carries the reason for rejecting the id; the Finally block still
                ' writes its own exit trace after the return.
                ___BRDebug.ExitMethod2(DebugMode.Remote, String.Format("Invalid media id {0}", mediaId), "CreatePeakFileByTask", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 614)
                Return New GuidResult() With {.FailMessage = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.InvalidMediaIDParenthesesText, mediaId.ToInvariantString)}
            End If

            ' Get the calling user
            Dim identity As ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            ' If the principal is not a ClaimsIdentity, the user lookup and the edit-permission
            ' check are skipped and CurrentTaskMyriadUser is left unchanged.
            If identity IsNot Nothing Then
                ' The null-conditional chain turns a failed validation or a missing user into
                ' Nothing, which the next check reports as not authenticated.
                Dim callingUser As MyriadUser = AuthorizedOpenApiConnections.GetValidatedUserInfo(identity)?.User?.GetAsMyriadUser()
                If callingUser Is Nothing Then
                    Return New GuidResult() With {.FailMessage = Localisation.My.Resources.GeneralResources.UserNotAuthenticatedText}
                End If
                ' System accounts skip the per-item check; any other caller must pass
                ' CanEditMediaItem for this media id before a task is created.
                If (Not callingUser.IsSystemAccount) AndAlso (Not DbCoreShared.CanEditMediaItem(mediaId, callingUser, True)) Then
                    ___BRDebug.ExitMethod2(DebugMode.Remote, "No permission to dest media id", "CreatePeakFileByTask", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 627)
                    Return New GuidResult() With {.FailMessage = MyriadDatabaseCore6.My.Resources.RemoteResources.UserDoesNotHavePermissionToDeleteMediaItemText}
                End If
                ' Records the validated caller on the engine before the task is created and
                ' started below.
                RemoteEditEngine.Current.CurrentTaskMyriadUser.Value = callingUser
            End If

            'Add To Logging
            RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.RemoteAccess, String.Format(MyriadDatabaseCore6.My.Resources.RemoteResources.DownloadMediaPackViaRESTAPIText, Me.Url))

            'Create Task
            Dim task = Await RemoteEditEngine.CreateMyriadTaskAsync(Of MyriadTasks.ProcessMediaItemMyriadTask)(RemoteEditEngine.Current.InternalMyriadDatabase.FileLocations, RemoteEditEngine.Current.InternalMyriadDatabase.DatabaseName, Nothing, Nothing, 0, True)

            task.CreatorLoginName = "(REST API)"

            ' The task is registered first, then prepared, then started. Every failure after
            ' registration removes it again by TaskGuid, so a half-set-up task does not remain in
            ' the manager. A failed registration returns without removal because nothing was
            ' added.
            Dim addResult = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(task)
            If Not addResult.Result Then
                Return New GuidResult(addResult)
            End If

            ' The parameters request only peak-file generation for this media id;
            ' forcePeakFileScan is passed through unchanged.
            Dim taskParams As New MyriadTasks.ProcessMediaItemMyriadTask.ProcessMediaItemTaskParams With {.MediaId = mediaId, .GeneratePeakFile = True, .ForcePeakFileScan = forcePeakFileScan}
            addResult = Await task.PrepareTaskAsync(taskParams, RemoteEditEngine.Current.TaskManager)

            If Not addResult.Result Then
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
                Return New GuidResult(addResult)
            End If

            ' StartTask returns its result directly. On success the caller receives the task GUID
            ' and can use it to follow the task.
            addResult = task.StartTask()

            If addResult.Result Then

                Return New GuidResult(task.TaskGuid)
            Else
                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
                Return New GuidResult(addResult)
            End If

        Catch ex As Exception
            ' Any exception, including one from the engine or task manager, is reported and
            ' returned as a failed GuidResult instead of leaving the action.
            ___BRDebug.ReportError(Nothing, ex.Message, ex, True, False)
            Return New GuidResult(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Remote, "", "CreatePeakFileByTask", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 678)
        End Try

    End Function

    ''' <summary>
    ''' Handles both aspx and HTML methods of downloading media files
    ''' </summary>
    ''' <param name="sessionId">Session ID for the file being downloaded</param>
    ''' <param name="mediaId">ID of the media file being downloaded</param>
    ''' <param name="filePart">Part of the media file to download, audio, graphics etc.</param>
    ''' <param name="format">The format of the download, WAV, MP3 etc.</param>
    ''' <returns>HTTPResponseMessage containing the download</returns>
    <ApiExplorerSettings(IgnoreApi:=True)>
    <HttpGet()>
    Public Async Function DownloadMediaFile(sessionId As String, mediaId As Integer, filePart As FilePartFlags, format As TransferFormatEnum) As Task(Of HttpResponseMessage)

        ' The metrics instance may be Nothing, so the counter is updated only when it exists.
        SharedInstance.SharedMetrics?.IncrementCounterValue("RESTCount", "DownloadMediaFileHTML")

        ' The session id picks the remote connection. An unknown session or, below, an unknown
        ' media id produces a Nothing response rather than an error result.
        Dim connection = RemoteConnectionManager.GetFromSessionId(sessionId)
        If connection Is Nothing Then
            Return Nothing
        End If
        ' Marks the connection as active now that a request has arrived for it.
        connection.UpdateMessageReceivedDate()

        Dim mediaItem = RemoteEditEngine.Current.InternalMyriadDatabase.GetMediaItem(mediaId)
        If mediaItem Is Nothing Then
            Return Nothing
        End If

        ' Builds the relative API URL that is logged as Path in the stats entry. For example,
        ' session "abc" and media 42 give "../../../api/media/abc?mediaId=42", followed by the
        ' ParameterToAPI output for filePart and format.
        Dim tag = "../../../api/media/" & sessionId & "?mediaId=" & ModGeneral.ToInvariantString(mediaItem.MediaID) & ModGeneral.ParameterToAPI("filePart", CInt(filePart)) & ModGeneral.ParameterToAPI("format", CInt(format))

        Dim tag2 As String

        ' Builds the route-style URL that is extended below and passed to ProcessRequest.
        tag2 = "../../../media/" & sessionId & "/" & ModGeneral.ToInvariantString(mediaId)

        Dim filepath As String

        ' The flags are tested in the order Audio, Graphics, Text, IMX, so the first set flag
        ' wins; Audio|Graphics downloads the audio path. With none of them set, the exception is
        ' outside any Try and leaves the action.
        If filePart.HasFlag(FilePartFlags.Audio) Then
            filepath = mediaItem.AudioPath
        ElseIf filePart.HasFlag(FilePartFlags.Graphics) Then
            filepath = mediaItem.GraphicsPath
        ElseIf filePart.HasFlag(FilePartFlags.Text) Then
            filepath = mediaItem.TextPath
        ElseIf filePart.HasFlag(FilePartFlags.IMX) Then
            filepath = mediaItem.IMXPath
        Else
            Throw New InvalidOperationException("Unknown filePart type")
        End If

        ' The download name comes from the stored path and is URL-escaped for use in the route and
        ' the response.
        Dim filename = Path.GetFileName(filepath)
        Dim encodedfilename = Uri.EscapeDataString(filename)
        ' The associated file's Length is used both for the stats entry and as the size handed to
        ' ProcessRequest.
        Dim filedetails = mediaItem.GetAssociatedFile(filepath)


        ' For a conversion format, filePart and format go into the route and the name takes the
        ' format's extension; "song.wav" becomes "song." plus GetExtension(format). For seFileThis
        ' the file is served under its own escaped name.
        If format <> TransferFormatEnum.seFileThis Then
            tag2 = tag2 & ModGeneral.ParameterToAPIPath("filePart", CInt(filePart)) & ModGeneral.ParameterToAPIPath("format", CInt(format))
            filename = Path.GetFileNameWithoutExtension(filename) & "." & ModGeneral.GetExtension(format)
            encodedfilename = Uri.EscapeDataString(filename)
        Else

            tag2 = tag2 & "/" & encodedfilename
        End If

        ' The remaining work runs in a delegate on a task started by Task.Factory.StartNew, and
        ' the action awaits that task. Inside it, calls are synchronous.
        Return Await Task(Of HttpResponseMessage).Factory.StartNew(Function()

                                                                       ' Stats are grouped per session. BytesIn is the size
                                                                       ' of the source file, even when a converted format
                                                                       ' is sent.
                                                                       SharedInstance.SharedMetrics?.AddPathStatLog(String.Format("RemoteStats_downloadmedia_{0}", sessionId), New PathStatItem() With {.Path = tag, .PathURL = mediaId & "/" & (filepath), .BytesIn = (filedetails.Length)})



                                                                       ' tag was built above from string concatenation, so
                                                                       ' execution continues into this branch.
                                                                       If tag IsNot Nothing Then

                                                                           connection.AddToLog(String.Format(My.Resources.RemoteResources.StartMediaDownloadViaRESTAPIText, filename), 1)

                                                                           Dim tokenSource As New Threading.CancellationTokenSource

                                                                           ' For converted downloads a transcode status is
                                                                           ' registered on the connection before the response
                                                                           ' is produced. Wait blocks the delegate until the
                                                                           ' registration finishes, and any fault surfaces as
                                                                           ' an AggregateException.
                                                                           If format <> TransferFormatEnum.seFileThis Then
                                                                               Dim status As New MediaFileConversionState() With {.MediaTitle = filename, .TargetFileName = filename, .SourceFileName = Path.GetFileName(filepath), .AudioMetadata = mediaItem.GetAudioCodecMetaData(filepath), .Status = MediaFileConversionState.StatusEnum.Initialised, .ReportAsFileTransfer = True}
                                                                               Dim addTranscodeResult = connection.AddFileTranscodeAsync(status)

                                                                               addTranscodeResult.Wait()
                                                                           End If


                                                                           ' The cancellation token is stored under the
                                                                           ' download file name. A later download with the same
                                                                           ' name on this connection replaces the earlier
                                                                           ' entry.
                                                                           connection.FileTransferCancellationTokenSource.AddOrUpdate(filename, tokenSource, Function(key, oldvalue) tokenSource)

                                                                           Dim controller = Me

                                                                           ' The files base path is formatted with the server's
                                                                           ' API listening port.
                                                                           Dim webAPIUrl = String.Format(ModGeneral.UrlWebApiFilesBasePath, RemoteEditEngine.Current.SharedServerSettings.ApiListeningPort)

                                                                           ' CType throws if the controller's logging or
                                                                           ' metrics instance is not of these types, so the
                                                                           ' download would fail before ProcessRequest.
                                                                           Dim downloadLogging As BluebirdSharedLogging = CType(controller.SharedLogging, BluebirdSharedLogging)

                                                                           Dim downloadMetrics As BluebirdSharedMetrics = CType(controller.SharedMetrics, BluebirdSharedMetrics)

                                                                           ' The full request URL and its query pairs are
                                                                           ' handed to the download source together with the
                                                                           ' connection and the URL helper.
                                                                           Dim requestURL = controller.Request.RequestUri.ToString


                                                                           Dim parameters = controller.Request.GetQueryNameValuePairs

                                                                           Dim source As New FileDownloadFromMyriad(connection, downloadLogging, downloadMetrics, requestURL, parameters, controller.Url, webAPIUrl, filename)

                                                                           ' ProcessRequest builds the response from the file
                                                                           ' path, escaped name, sensitivity flag, format,
                                                                           ' size, route and cancellation token registered
                                                                           ' above.
                                                                           Return DownloadHelper.ProcessRequest(source, controller.User, filepath, encodedfilename, mediaItem.IsSensitiveAudio, format, True, (filedetails.Length), filename, tag2, sessionId, tokenSource, RemoteEditEngine.Current.FileLocations)

                                                                       Else
                                                                           Throw New ArgumentException("Media Pack Package type not recognised")
                                                                       End If

                                                                   End Function)
    End Function

    ''' <summary>
    ''' Downloads a file image from the remote server
    ''' </summary>
    ''' <param name="sessionId">Session ID for this download</param>
    ''' <param name="mediaId">Media ID of the media file being dowloaded</param>
    ''' <param name="filename">Name of the file image to download</param>
    ''' <returns>HTTPResponseMessage containing the download</returns>
    <ApiExplorerSettings(IgnoreApi:=True)>
    <HttpGet()>
    Public Async Function DownloadMediaFileItem(sessionId As String, mediaId As Integer, filename As String) As Task(Of HttpResponseMessage)

        SharedInstance.SharedMetrics?.IncrementCounterValue("RESTCount", "DownloadMediaFileItemHTML")

        Dim connection = RemoteConnectionManager.GetFromSessionId(sessionId)
        If connection Is Nothing Then
            Return Nothing
        End If
        connection.UpdateMessageReceivedDate()

        ' Combines session and name into the cancellation key; session "abc" and "cover.jpg" give
        ' "abc-cover.jpg".
        Dim downloadId = sessionId & "-" & filename

        Dim tag = "../../../api/media/" & sessionId & "/" & ModGeneral.ToInvariantString(mediaId) & "/" & filename


        ' The route form is passed to ProcessRequest; the tag built above is used only for the
        ' stats entry.
        Dim tag2 = "../../../media/" & sessionId & "/" & mediaId & "/" & filename
        Dim mediaItem = RemoteEditEngine.Current.InternalMyriadDatabase.GetMediaItem(mediaId)
        If mediaItem Is Nothing Then
            Return Nothing
        End If

        ' filename comes from the request. A rooted name makes Path.Combine return that name
        ' alone, and ".." segments can move out of the media folder, which is why the containment
        ' check follows.
        Dim filepath As String = Path.Combine(mediaItem.MediaFilesPath, filename)

        If filepath Is Nothing Then
            Return Nothing
        End If

        ' A resolved path outside the media's files folder produces a Nothing response, and
        ' nothing is read.
        If Not IsWithinFolder(mediaItem.MediaFilesPath, filepath) Then
            Return Nothing
        End If

        Dim filedetails = mediaItem.GetAssociatedFile(filepath)

        Return Await Task(Of HttpResponseMessage).Factory.StartNew(Function()

                                                                       ' Unlike the whole-file download, this stats entry
                                                                       ' carries no PathURL.
                                                                       SharedInstance.SharedMetrics?.AddPathStatLog(String.Format("RemoteStats_downloadmedia_{0}", sessionId), New PathStatItem() With {.Path = tag, .BytesIn = (filedetails.Length)})
                                                                       If tag IsNot Nothing Then

                                                                           connection.AddToLog(String.Format(My.Resources.RemoteResources.StartMediaDownloadViaRESTAPIText, filename), 1)

                                                                           Dim tokenSource As New Threading.CancellationTokenSource

                                                                           ' Keyed by session and file name, so two sessions
                                                                           ' fetching the same item keep separate cancellation
                                                                           ' tokens.
                                                                           connection.FileTransferCancellationTokenSource.AddOrUpdate(downloadId, tokenSource, Function(key, oldvalue) tokenSource)

                                                                           Dim controller = Me

                                                                           Dim webAPIUrl = String.Format(ModGeneral.UrlWebApiFilesBasePath, RemoteEditEngine.Current.SharedServerSettings.ApiListeningPort)

                                                                           Dim downloadLogging As BluebirdSharedLogging = CType(controller.SharedLogging, BluebirdSharedLogging)

                                                                           Dim downloadMetrics As BluebirdSharedMetrics = CType(controller.SharedMetrics, BluebirdSharedMetrics)

                                                                           Dim requestURL = controller.Request.RequestUri.ToString


                                                                           Dim parameters = controller.Request.GetQueryNameValuePairs

                                                                           Dim source As New FileDownloadFromMyriad(connection, downloadLogging, downloadMetrics, requestURL, parameters, controller.Url, webAPIUrl, filename)

                                                                           ' The raw file name is passed where the whole-file
                                                                           ' download passes the escaped name, with format 0
                                                                           ' and both flags False.
                                                                           Return DownloadHelper.ProcessRequest(source, controller.User, filepath, filename, False, 0, False, (filedetails.Length), filename, tag2, sessionId, tokenSource, RemoteEditEngine.Current.FileLocations)


                                                                       Else
                                                                           Throw New ArgumentException("Media Pack Package type not recognised")
                                                                       End If

                                                                   End Function)
    End Function

    ''' <summary>
    ''' Uploads a file to the staging directory
    ''' </summary>
    <ApiExplorerSettings(IgnoreApi:=True)>
    <HttpPost>
    Public Async Function UploadFileToStaging(sessionId As String, filename As String, transcodeFilename As String) As Task(Of BooleanResult)

        ' The entry trace is matched by the exit trace in the outer Finally block and by the
        ' early-exit traces below.
        ___BRDebug.EnterMethod2(DebugMode.Remote, "", "UploadFileToStaging", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 1003)

        Dim connection As RemoteConnection = Nothing

        Try
            ' If the session is unknown, connection is Nothing and UpdateMessageReceivedDate
            ' throws. The catch turns that, or any other lookup failure, into a not-authenticated
            ' result.
            connection = RemoteConnectionManager.GetFromSessionId(sessionId)
            connection.UpdateMessageReceivedDate()
        Catch ex As Exception

            ___BRDebug.ExitMethod2(DebugMode.Remote, String.Format("No remote connection for Session Id {0}", sessionId), "UploadFileToStaging", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 1012)

            Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)

        End Try


        ' Storage availability is checked before any transfer state or file is created.
        If Await connection.MyriadDatabase.Media.CheckHasAvailableMediaStorageAsync() = False Then

            ___BRDebug.ExitMethod2(DebugMode.Remote, "No available Media Storage", "UploadFileToStaging", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 1017)

            Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.CannotUploadContentNoAvailableSpaceErrorText)

        End If

        ' These are declared outside the Try so the Finally block can dispose the stream and
        ' unhook its handler on every path.
        Dim audioStream As ReadWriteProgressStream = Nothing

        Dim streamDisposedEvent As ReadWriteProgressStream.DisposedEventHandler = Nothing

        Try

            ' The transfer state starts as Transferring and uses the file name as its title;
            ' progress reports later refer to this same object.
            Dim transferState As New RemoteFileTransferState() With {.Status = RemoteFileTransferState.StatusEnum.Transferring, .MediaTitle = filename,
                .Transfer = New MediaFileUpload()}

            ___BRDebug.Append("Adding file transfer", DebugMode.Remote, DebugIndent.None)

            ' Registers the transfer on the connection before any bytes are read.
            Await connection.AddFileTransferAsync(transferState)

            ' A no-op handler that is attached to the stream's Disposed event and removed in the
            ' Finally block.
            streamDisposedEvent = Sub()
                                  End Sub


            'NOTE: If an exception is thrown here the sender 'Transfer Complete' method will better be able to report an error

            ___BRDebug.Append("Reading FileStream", DebugMode.Remote, DebugIndent.None)

            Await connection.SetTransferStatusAsync(transferState, RemoteFileTransferState.StatusEnum.Transferring)

            ' Each session writes into its own subfolder of the staging directory, created on
            ' first use.
            Dim serverPath = Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, sessionId)

            If Not Directory.Exists(serverPath) Then Directory.CreateDirectory(serverPath)

            Dim stagingFolder = serverPath

            serverPath = Path.Combine(serverPath, filename)

            ' The name is checked only after it is joined to the session folder. A name such as
            ' "..\x.wav" resolves outside it and throws, and the catch below reports that as a
            ' failed upload. By then the folder already exists.
            If Not IsWithinFolder(stagingFolder, serverPath) Then
                Throw New ArgumentException("Invalid file name", NameOf(filename))
            End If

            Dim uploadStopwatch = Stopwatch.StartNew()

            connection.AddToLog(String.Format(Localisation.My.Resources.GeneralResources.ReceivingFile0To1Text, filename, serverPath), AppLogItemStruct.SourceTypeEnum.RemoteAccess, RemoteLogging.LoggingLevelEnum.Information)

            Dim bufferSize As Integer = GetStagingReceiveBufferSize()

            ' FileMode.Create replaces an existing file with the same name, and FileShare.None
            ' blocks other opens while the upload is written.
            Using fstream As New FileStream(serverPath, FileMode.Create, FileAccess.Write, FileShare.None, bufferSize)

                ' The wrapper receives the request's Content-Length, which is Nothing when the
                ' header is absent.
                audioStream = New ReadWriteProgressStream(fstream, True, Request.Content.Headers.ContentLength)

                ' Each write raises WriteProgress, which is forwarded to the connection with the
                ' transfer state, transcode name and file name.
                AddHandler audioStream.WriteProgress, Sub(progress, totalProgress, streamObject) connection.TransferCompleteProgress(transferState, transcodeFilename, filename, True, progress, totalProgress, streamObject)
                AddHandler audioStream.Disposed, streamDisposedEvent

                ' The whole request body is copied through the progress stream into the file.
                Await Request.Content.CopyToAsync(audioStream)


                uploadStopwatch.Stop()

                Dim speed As Double

                ' Speed is bytes ÷ seconds ÷ 1,048,576; 10,485,760 bytes in 2 s gives 5.00 MB/s. A
                ' zero elapsed time reports 0 instead of dividing by zero.
                If uploadStopwatch.Elapsed.TotalSeconds > 0 Then
                    speed = audioStream.Length / uploadStopwatch.Elapsed.TotalSeconds / (1024 * 1024)
                Else
                    speed = 0
                End If

                ___BRDebug.Append(String.Format("Total Bytes Read: {0}, speed: {1:F2} MB/s. Finalising upload", audioStream.Length, speed), DebugMode.Remote, DebugIndent.None)

                connection.AddToLog(String.Format("Finished receiving {0} bytes for '{1}' ({2:F2} MB/s)", audioStream.Length, filename, speed), AppLogItemStruct.SourceTypeEnum.RemoteAccess, RemoteLogging.LoggingLevelEnum.Information)
            End Using

            ' Success is returned only after the Using block has closed the file.
            Return New BooleanResult(True)

        Catch ex As Exception

            ' connection is known here, because a missing one returned earlier. The failure is
            ' logged with the exception message.
            connection.AddToLog(String.Format(Localisation.My.Resources.GeneralResources.UploadOfFileValueFailedText, filename, ex.Message), AppLogItemStruct.SourceTypeEnum.RemoteAccess, RemoteLogging.LoggingLevelEnum.Error)

            ' The caller gets the exception type name and the HResult as eight hex digits;
            ' -2146233088 formats as "80131500".
            Return New BooleanResult(False, String.Format(Localisation.My.Resources.GeneralResources.UploadOfFileFailedHresultErrorText, filename, ex.GetType.Name, ex.HResult.ToString("X8")))

        Finally
            ' The stream is disposed on every path, including failures part-way through the copy.
            If audioStream IsNot Nothing Then
                audioStream?.Dispose()
                If streamDisposedEvent IsNot Nothing Then
                    RemoveHandler audioStream.Disposed, streamDisposedEvent
                End If
            End If
            ___BRDebug.ExitMethod2(DebugMode.Remote, "", "UploadFileToStaging", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\WebControllers\MediaController.vb", 1109)
        End Try

    End Function

    ''' <summary>
    ''' Resolves both paths to absolute form and tests whether the candidate lies under the folder;
    ''' an empty or Nothing folder means the current directory. A candidate equal to the folder
    ''' itself, without a trailing separator, does not match.
    ''' </summary>
    Private Shared Function IsWithinFolder(folder As String, candidate As String) As Boolean
        Dim baseFull = If(String.IsNullOrEmpty(folder), Directory.GetCurrentDirectory(), Path.GetFullPath(folder))
        ' The trailing separator stops a sibling such as "C:\StagingOther\x" from matching the
        ' folder "C:\Staging".
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) AndAlso Not baseFull.EndsWith(Path.AltDirectorySeparatorChar.ToString()) Then
            baseFull &= Path.DirectorySeparatorChar
        End If
        Dim candidateFull = Path.GetFullPath(candidate)
        ' The prefix test ignores case and uses ordinal comparison, so "C:\staging\a" matches
        ' "C:\Staging\".
        Return candidateFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function


End Class

End Namespace
