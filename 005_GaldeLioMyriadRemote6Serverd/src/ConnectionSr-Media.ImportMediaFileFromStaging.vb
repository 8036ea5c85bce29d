' Serves SignalR hub calls for remote media editing: one queues a background task that builds a
' peak file for a media item, and the other imports a file the client has placed in its
' per-session staging folder into a media item. Both methods start with the same guard sequence.
' Each looks up the remote connection by the SignalR connection id and refreshes its received
' timestamp. It then requires media editing to be enabled for the station, a logged-in user, and
' edit permission on the item, and returns a failed result with a message if any of these is
' missing. The peak path creates a task, registers it with the edit engine's task manager,
' prepares it with parameters, and starts it. The import path confines the client-supplied
' filename to the session folder through IsStagedFileWithinFolder before the database import moves
' the file. Exceptions in either method are caught and returned as failed results instead of
' propagating to the client.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements IMediaSr

    ''' <summary>
    ''' On success the client receives the new task's Guid so it can follow the work; the task is
    ''' created against this connection with the caller's callbackId. If preparation or start fails,
    ''' the task is removed from the manager before the failure is returned.
    ''' </summary>
    Public Async Function CreateMediaPeakFileByTask(mediaId As Integer,
                                                    forcePeakFileScan As Boolean,
                                                    callbackId As Integer) _
    As Task(Of GuidResult) Implements IMediaSr.CreateMediaPeakFileByTask
        Try
            ' If the lookup yields Nothing, the first member access in the With block throws, and
            ' the outer Catch turns that into a failed GuidResult.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            With remoteConnection
                ' The timestamp is updated before any check, so rejected calls still count as
                ' activity on the connection.
                .UpdateMessageReceivedDate()

                Dim metricProperties As New Dictionary(Of String, String)

                ' The checks run in a fixed order: station feature, then login, then item
                ' permission. The permission check passes MyriadUser, so the login check has to
                ' come first.
                If Not .CanRemoteEditMedia Then
                    .AddToLog(String.Format("Cannot Create the Peak file for Media {0}, Media editing not enabled for station",
                                            mediaId),
                              AppLogItemStruct.SourceTypeEnum.File,
                              LoggingLevelEnum.Warning)

                    Return New GuidResult With {
                        .FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText
                    }
                End If

                If .MyriadUser Is Nothing Then
                    Return New GuidResult(Nothing,
                                          MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNotLoggedInText)
                End If

                If Not DbCoreShared.CanEditMediaItem(mediaId,
                                                     .MyriadUser,
                                                     True) Then
                    remoteConnection.AddToLog(String.Format("Rejected create Peak file for media '{0}', user does not have permissions to edit destination item",
                                                            mediaId),
                                              AppLogItemStruct.SourceTypeEnum.File,
                                              LoggingLevelEnum.Warning)

                    Return New GuidResult(Nothing,
                                          String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.
                                              NoPermissionsToEditDestinationMediaItemValueText,
                                                        mediaId))
                End If

                remoteConnection.AddToLog(String.Format("Creating Peak file for '{0}'", mediaId),
                                          AppLogItemStruct.SourceTypeEnum.File,
                                          LoggingLevelEnum.Information)

                ' The task is created with autoRemoveOnCompletion set. This method removes it
                ' explicitly only on the prepare and start failure branches below.
                Dim myriadTask = Await CreateConnectionMyriadTaskAsync(Of ProcessMediaItemMyriadTask)(remoteConnection,
                                                                                                     callbackId,
                                                                                                     autoRemoveOnCompletion:=True)

                ' The task is registered before its parameters are prepared, and PrepareTaskAsync
                ' is handed this same manager. A failed registration returns its result straight
                ' away.
                Dim result = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(myriadTask)
                If Not result.Result Then
                    Return New GuidResult(result)
                End If

                ' Only peak generation is requested for this item; forcePeakFileScan is passed
                ' through unchanged from the caller.
                Dim myriadTaskParams =
                    New ProcessMediaItemMyriadTask.ProcessMediaItemTaskParams With {
                        .MediaId = mediaId,
                        .GeneratePeakFile = True,
                        .ForcePeakFileScan = forcePeakFileScan
                    }

                result = Await myriadTask.PrepareTaskAsync(parameters:=myriadTaskParams,
                                                           manager:=RemoteEditEngine.Current.TaskManager)
                If Not result.Result Then
                    ' The task is already registered with the manager at this point, so it is
                    ' removed before returning the failure to keep a task that never started from
                    ' staying listed.
                    Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(myriadTask.TaskGuid)

                    Return New GuidResult(result)
                End If

                If Not result.Result Then
                    Return New GuidResult(result)
                End If

                ' StartTask is called synchronously, and its result decides below whether the Guid
                ' is returned or the task is removed.
                result = myriadTask.StartTask()

                ' CStr stores the flag as "True" or "False". The event is tracked whether or not
                ' the start succeeded.
                metricProperties("ConnectionHasNewsDatabase") = CStr(.MyriadNewsDatabase IsNot Nothing)

                _Metrics.TrackEvent("CreatePeakFileByTask",
                                    metricProperties,
                                    Nothing)

                If result.Result Then
                    Return New GuidResult(myriadTask.TaskGuid)

                Else
                    Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(myriadTask.TaskGuid)

                    Return New GuidResult(result)
                End If

            End With

        Catch ex As Exception
            ' The text returned by ReportError becomes the failure message, and the exception is
            ' attached to the result.
            Dim s As String = ___BRDebug.ReportError(Nothing,
                                                     "couldn't find connection",
                                                     ex,
                                                     True,
                                                     False)

            Return New GuidResult(s, ex)
        End Try
    End Function

    ' ReSharper disable once UnusedMember.Global
    Public Async Function ImportMediaFileFromStaging(filename As String,
                                                     mediaId As Integer,
                                                     params As MyriadMedia.
                                                        ImportMediaFileParams) _
    As Task(Of ObjectResult(Of MediaItem)) Implements IMediaSr.ImportMediaFileFromStaging
        ' Imports the staged file named by filename into mediaId and returns the item as read back
        ' from the database afterwards. Because MoveFile is forced on, the staged file is moved
        ' into place rather than copied.
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            With remoteConnection
                .UpdateMessageReceivedDate()

                Dim telemetryStopwatch = Stopwatch.StartNew()
                Dim telemetryStart = DateTime.UtcNow
                Dim metricProperties As New Dictionary(Of String, String)

                If Not .CanRemoteEditMedia Then
                    .AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CannotImportMediaFileIntoMediaEditingNotEnabledForStationText,
                                            filename,
                                            mediaId),
                                            AppLogItemStruct.SourceTypeEnum.File,
                                            LoggingLevelEnum.Warning)

                    Return New ObjectResult(Of MediaItem)(Nothing, MyriadDatabaseCore6.My.Resources.
                                                              DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
                End If

                If .MyriadUser Is Nothing Then
                    Return New ObjectResult(Of MediaItem)(Nothing, MyriadPlayoutCore6.My.Resources.
                                                              PlayoutStringResources.UserNotLoggedInText)
                End If

                If Not DbCoreShared.CanEditMediaItem(mediaId,
                                                     .MyriadUser,
                                                     True) Then
                    remoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedImportStagedMediaFileToValueNoPermissionsToEditDestinationItemText,
                                                            filename,
                                                            mediaId),
                                              AppLogItemStruct.SourceTypeEnum.File,
                                              LoggingLevelEnum.Warning)

                    Return New ObjectResult(Of MediaItem)(Nothing, String.Format(MyriadPlayoutCore6.My.Resources.
                                                                                 PlayoutStringResources.NoPermissionsToEditDestinationMediaItemValueText,
                                                                                 mediaId))
                End If

                ' The staging subfolder is the session id without its "urn:uuid:" prefix. For
                ' example, session "urn:uuid:abc" maps to the folder "abc" under the configured
                ' staging directory.
                Dim userPath = .SessionId.Replace("urn:uuid:", "")

                Dim userStagingFolder As String = IO.Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory,
                                                                  userPath)

                ' This holds the full path of the staged file, built from a client-supplied name
                ' that may contain ".." segments or be rooted. Path.Combine returns the second
                ' argument unchanged when that argument is rooted.
                Dim stagingDirectory As String = IO.Path.Combine(userStagingFolder,
                                                                 filename)

                ' The containment test runs on normalised paths, so a name such as
                ' "..\other\x.wav" that resolves outside the session folder is rejected before the
                ' file is touched.
                If Not IsStagedFileWithinFolder(userStagingFolder, stagingDirectory) Then
                    remoteConnection.AddToLog(String.Format("Rejected import of staged media file '{0}' into '{1}', file is not in the staging folder",
                                                            filename,
                                                            mediaId),
                                              AppLogItemStruct.SourceTypeEnum.File,
                                              LoggingLevelEnum.Warning)

                    Return New ObjectResult(Of MediaItem)(Nothing, "Invalid staged file name")
                End If

                ' Extension and size are read only for metrics. Any error while reading them is
                ' swallowed so that gathering metrics cannot stop the import.
                Try
                    metricProperties("originalFileExtension") = IO.Path.GetExtension(stagingDirectory)

                    metricProperties("originalFileSize") = ModGeneral.ToInvariantString(___BRGeneral.GetFileLength(stagingDirectory))

                Catch ex As Exception
                End Try

                remoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportingStagedMediaFileValueIntoValueText,
                                                        filename,
                                                        mediaId),
                                          AppLogItemStruct.SourceTypeEnum.File,
                                          LoggingLevelEnum.Information)

                ' OR-ing in MoveFile keeps whatever flags the client sent and adds the move
                ' behaviour on top.
                params.Flags = params.Flags Or MyriadMedia.ImportMediaFileParams.ImportFlags.MoveFile

                Dim result = Await remoteConnection.MyriadDatabase.Media.ImportMediaFileAsync(mediaId,
                                                                                              stagingDirectory,
                                                                                              params,
                                                                                              adoptConnection:=True)
                Dim debugText As String = String.Format("result: '{0}'", result.ToString())
                ___BRDebug.Append(debugText, DebugMode.Notice, DebugIndent.None)

                ' When the import fails, the log line joins the localised message with the failure
                ' reason, while the client receives only the failure reason.
                If Not result.Success Then
                    remoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportStagedMediaFile0IntoFailedText, filename,
                                                            mediaId) & result.FailureReason,
                                              AppLogItemStruct.SourceTypeEnum.File,
                                              LoggingLevelEnum.Information)

                    Return New ObjectResult(Of MediaItem)(Nothing,
                                                          result.FailureReason)
                End If

                remoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ImportStagedMediaFileValueIntoValueText,
                                                        filename,
                                                        mediaId),
                                          AppLogItemStruct.SourceTypeEnum.File,
                                          LoggingLevelEnum.Information)

                ' The item is read back after a successful import so the client gets the stored
                ' state. A Nothing result is reported as its own failure even though the file was
                ' already imported.
                Dim item = .MyriadDatabase.Media.ReadEntireItem(mediaId,
                                                                adoptConnection:=True)

                If item Is Nothing Then
                    Return New ObjectResult(Of MediaItem)(Nothing, MyriadPlayoutCore6.My.Resources.
                                                              PlayoutStringResources.MediaItemImportedButCouldNotBeReadBackFromTheMediaWallText)
                End If

                metricProperties("SourceType") = "MediaFile"
                ' The length is stored in milliseconds. For example, a 3.5 second item gives 3500,
                ' which CStr turns into "3500".
                metricProperties("TotalLength") = CStr(item.TotalLength.TotalMilliseconds)
                metricProperties("itemType") = item.ItemType.ToString
                metricProperties("ConnectionHasNewsDatabase") = CStr(remoteConnection.MyriadNewsDatabase IsNot Nothing)

                _Metrics.TrackEvent("ImportMediaItem",
                                    metricProperties,
                                    Nothing)

                Return New ObjectResult(Of MediaItem)(item)
            End With

        Catch ex As Exception
            ___BRDebug.ReportError(Nothing,
                                   "couldn't find connection",
                                   ex,
                                   True,
                                   False)

            ' The exception itself becomes the failed result. Unlike the peak method, the text
            ' returned by ReportError is not used here.
            Return New ObjectResult(Of MediaItem)(ex)
        End Try
    End Function

    ''' <summary>
    ''' Both paths are made absolute with GetFullPath, which resolves "." and ".." segments.
    ''' Trailing separators are trimmed from the folder and exactly one is added back. That way a
    ''' sibling such as "C:\staging\abc2\x" does not match the prefix "C:\staging\abc\".
    ''' </summary>
    Private Shared Function IsStagedFileWithinFolder(folder As String, filePath As String) As Boolean
        Dim fullFolder = IO.Path.GetFullPath(folder).TrimEnd(IO.Path.DirectorySeparatorChar,
                                                             IO.Path.AltDirectorySeparatorChar) &
                         IO.Path.DirectorySeparatorChar
        Dim fullPath = IO.Path.GetFullPath(filePath)

        ' The path must be longer than the folder prefix, so the folder itself is not accepted.
        ' The prefix test is ordinal and ignores case.
        Return fullPath.Length > fullFolder.Length AndAlso
               fullPath.StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
