' Replaces a media item's audio with a file the client has already uploaded to its own staging
' folder, as a background task. The hub method first checks station editing rights, the logged-in
' user and edit permission on the item. It then keeps the file name inside this session's staging
' folder and reads the existing item. Next it creates an import task tied to the connection and
' callback id, registers it with the shared task manager, prepares it in replace mode and starts
' it. The caller gets the task GUID on success, and a task that fails to prepare or start is
' removed from the manager again.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.SmoothStream6
Imports Microsoft.AspNet.SignalR
Imports System.Data.SqlClient
Imports System.Threading.Tasks

Partial Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region " ReplaceMediaItemAudioFromStagingByTask "

    ''' <summary>
    ''' Every early return happens before any task is registered, so nothing needs undoing on those
    ''' paths.
    ''' </summary>
    Async Function ReplaceMediaItemAudioFromStagingByTask(mediaId As Integer, filename As String, callbackId As Integer) As Task(Of GuidResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReplaceMediaItemAudioFromStagingByTask
        __BREnterMethod?.Invoke()
        Try
            ' The connection is looked up by the SignalR connection id, and any exception in the
            ' body is turned into an error result by the outer Catch.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With remoteConnection
                .UpdateMessageReceivedDate()

                Dim values As New Dictionary(Of String, String)

                ' The first and third checks also write a line to the connection's log before
                ' returning.
                If remoteConnection.CanRemoteEditMedia = False Then
                    remoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CannotReplaceMediaFileValueIntoValueMediaEditingNotEnabledForStationText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                    Return New GuidResult(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
                End If

                Dim user = remoteConnection.MyriadUser
                If user Is Nothing Then
                    Return New GuidResult(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNotLoggedInText)
                End If

                If DbCoreShared.CanEditMediaItem(mediaId, user, True) = False Then
                    remoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedReplaceMediaWithStagedFileNoPermissionsToEditDestinationItemText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                    Return New GuidResult(Nothing, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditDestinationMediaItemValueText, mediaId))
                End If

                ' The session id, minus any "urn:uuid:" prefix, names this connection's staging
                ' subfolder.
                Dim userFolder = .SessionId.Replace("urn:uuid:", "")

                Dim userDirectory = IO.Path.Combine(My.MyWpfExtension.Application.RemoteEditServerSettings.StagingDirectory, userFolder)
                Dim filePath = IO.Path.Combine(userDirectory, filename)

                ' Appending a separator stops a sibling folder sharing the prefix from passing.
                ' With folder "abc", a name resolving to "abc2\x.wav" does not start with "abc\"
                ' and is rejected, as is any "..\" name that climbs out.
                Dim fullUserDirectory = IO.Path.GetFullPath(userDirectory).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                If Not IO.Path.GetFullPath(filePath).StartsWith(fullUserDirectory, StringComparison.OrdinalIgnoreCase) Then
                    Return New GuidResult(Nothing, "Invalid staged file name")
                End If

                ' Extension and size are gathered only for metrics; if reading them throws, the
                ' import still proceeds without those keys.
                Try
                    values("originalFileExtension") = IO.Path.GetExtension(filePath)
                    values("originalFileSize") = filePath.GetFileLength.ToInvariantString
                Catch ex As Exception

                End Try

                ' The flags downmix to stereo, build a peaks file, and back up both old edits and
                ' old masters before the audio is replaced.
                Dim params As New ImportMediaFileParams With {
                    .Flags = ImportMediaFileParams.ImportFlags.ForceDownmixStereo Or ImportMediaFileParams.ImportFlags.BackupOldEdits Or ImportMediaFileParams.ImportFlags.PeaksFile}
                params.Flags = params.Flags Or ImportMediaFileParams.ImportFlags.BackupOldMasters

                Dim mediaItemResult = Await .MyriadDatabase.Media.ReadItemAsync(mediaId)
                Dim mediaItem = mediaItemResult?.Result

                If mediaItem Is Nothing Then
                    __BRExitMethod?.Invoke("Failed to read existing Media item")
                    Return New GuidResult(mediaItemResult)
                End If

                ' Items whose total length is negative are refused before any task exists.
                If mediaItem.TotalLength < TimeSpan.Zero Then
                    __BRExitMethod?.Invoke("Existing Media item is empty")
                    Return New GuidResult(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExistingMediaItemEmptySoCannotHaveAudioReplacedText, Nothing)
                End If

                Dim task = Await CreateConnectionMyriadTaskAsync(Of ImportMediaMyriadTask)(remoteConnection, callbackId, True)

                Dim taskResult = Await RemoteEditEngine.Current.TaskManager.AddNewTaskAsync(task)
                If taskResult.Result = False Then Return New GuidResult(taskResult)

                ' Replace mode targets the existing media id, and the staged file is deleted once
                ' the import succeeds.
                Dim parameters As New ImportMediaMyriadTask.ImportMediaTaskParams With {
                        .Filename = filePath,
                        .MediaId = mediaId,
                        .ImportParams = params,
                        .DeleteSourceFileOnSuccess = True,
                        .ReplaceMode = True
                    }

                ' Preparation runs after registration, so a failure here removes the task so it
                ' does not stay registered but never started.
                taskResult = Await task.PrepareTaskAsync(parameters, RemoteEditEngine.Current.TaskManager)
                If taskResult.Result = False Then
                    Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
                    Return New GuidResult(taskResult)
                End If

                taskResult = task.StartTask()

                values("ConnectionHasNewsDatabase") = (Not remoteConnection.MyriadNewsDatabase Is Nothing)

                ' The metrics event is sent whether or not the start succeeded.
                _Metrics.TrackEvent("ReplaceMediaItemAudio", values, Nothing)

                If taskResult.Result = True Then
                    Return New GuidResult(task.TaskGuid)
                End If

                Await RemoteEditEngine.Current.TaskManager.RemoveTaskAsync(task.TaskGuid)
                Return New GuidResult(taskResult)
            End With
        Catch ex As Exception
            Dim errorText = __BRReportError("couldn't find connection", ex)
            Return New GuidResult(errorText, ex)
        Finally
            __BRExitMethod?.Invoke()
        End Try
    End Function

#End Region

End Class
