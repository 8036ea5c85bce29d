' Accepts a multipart HTTP upload of audio files and turns the first file that isn't an EDL into a
' background import task for one media ID. The request is validated, a media ID is taken directly
' or found from an item type, and the caller's edit permission is checked. An empty import task is
' then created and registered with the task manager before anything is saved, so it has a Guid and
' overlapping media tasks can be refused. Next the media ID may be reserved, the files are written
' to a fresh staging subfolder, and the task is prepared and started, with failures inside the
' upload block removing the task and releasing any reservation this call made.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Security.Claims
Imports System.Threading
Imports System.Web.Http

Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPublicData.Core.Models.Responses

Imports GaldeLio.MyriadRemote6.Serverd.Connections.Responses

Namespace Connections.Api

    Partial Public Class MediaController
        Inherits ApiController

#Region "Upload, Import And Import Responses"

        ''' <summary>
        ''' Uploads a media file, one or more audio files can be uploaded in a multipart message, the files will be saved to a unique subfolder in the Staging/UploadedFiles folder
        ''' Commences an import of the first usable audio file in the upload subfolder, any other files are deleted, complete with the subfolder
        ''' </summary>
        ''' <returns>An UploadAndImportResult</returns>
        ''' <remarks></remarks>
        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True, AllowAccessViaUserToken:=True)>
        Public Async Function UploadAndImport(Optional mediaId As Integer? = Nothing, Optional itemType As MediaItemTypes? = Nothing) As Task(Of UploadAndImportResult)

            ' Opens the trace scope that the ExitMethod calls on the return paths below close.
            EnterMethod("UploadAndImport")

            ' Check content type multipart/form-data
            If Not Request.Content.IsMimeMultipartContent() Then
                ExitMethod("Failed, didn't contain multipart/form-data")
                ' Failures come back as a result with FailMessage set, not as an HTTP error, so
                ' callers must inspect the returned object.
                Return New UploadAndImportResult With {.FailMessage = GeneralResources.ExpectingMultipartFormDataText}
            End If

            ' Increment RESTCount and add detail
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "UploadAndImport")

            ' Inside this block every member starting with a dot belongs to
            ' RemoteEditEngine.Current.
            With RemoteEditEngine.Current

                ' Get Database
                Dim dbMyriad = .InternalMyriadDatabase

                ' Validate media ID
                If Not mediaId.HasValue OrElse mediaId.Value <= 0 Then
                    ' A missing or non-positive mediaId needs an itemType; for example mediaId = 0
                    ' with no itemType stops here.
                    If Not itemType.HasValue Then
                        ExitMethod("No Media ID/ItemType supplied")
                        Return New UploadAndImportResult With {.FailMessage = "You must supply either a mediaId or an itemType"}
                    End If

                    ' User has supplied a MediaItemType so find an available Media Id
                    mediaId = dbMyriad.Media.FindFirstAvailableIdByItemType(itemType.Value, False, False, True)
                    ' A found ID of zero or below means no free slot exists for that item type.
                    If mediaId <= 0 Then
                        ExitMethod("No available Media ID found for item type " & itemType.Value.ToString)
                        Dim result = New UploadAndImportResult With
                        {
                            .FailMessage = "No available Media ID found for item type " & itemType.Value.ToString
                        }
                        Return result
                    End If
                End If
                ' This check applies to both a caller-supplied ID and one found from the item
                ' type.
                If Not dbMyriad.IsMediaIdValid(mediaId.Value) Then
                    ExitMethod("Invalid mediaId")
                    Return New UploadAndImportResult With {.FailMessage = "invalid Media ID"}
                End If

                ' Get user from token
                Dim iClaimedIdentity As ClaimsIdentity = TryCast(Me.User.Identity, ClaimsIdentity)
                ' The user and permission checks run only for a claims identity; otherwise
                ' CurrentTaskMyriadUser keeps whatever value it already holds.
                If iClaimedIdentity IsNot Nothing Then
                    Dim currentUser = AuthorizedOpenApiConnections.GetValidatedUserInfo(iClaimedIdentity)?.User?.GetAsMyriadUser
                    If currentUser Is Nothing Then
                        ExitMethod("User not authenticated")
                        Return New UploadAndImportResult With {.FailMessage = GeneralResources.UserNotAuthenticatedText}
                    End If
                    ' System accounts skip the per-item edit permission check.
                    If Not currentUser.IsSystemAccount AndAlso Not DbCoreShared.CanEditMediaItem(mediaId.Value, currentUser, True) Then
                        ExitMethod("No permission to dest media id")
                        Return New UploadAndImportResult With {.FailMessage = PlayoutStringResources.UserDoesNotHavePermissionToUpdateMediaItemText}
                    End If

                    ' Stored so the task created below is attributed to this user through
                    ' CurrentTaskMyriadUser.
                    .CurrentTaskMyriadUser.Value = currentUser
                End If

                ' Check if any other media tasks are running that affects the same mediaID
                Dim guids = .TaskManager.GetExistingMediaTasks(mediaId)
                ' Any existing task on this media ID refuses the request, and the Guids are
                ' returned so the caller can follow those tasks.
                If guids.Any Then
                    ExitMethod("Failed, Media Tasks already running")
                    Return New UploadAndImportResult With
                    {
                        .FailMessage = "Media Tasks are already running that affect this media item",
                        .RelatedGuids = guids
                    }
                End If

                ' Create an empty task so we can use its Guid
                Dim importTask = Await RemoteEditEngine.CreateMyriadTaskAsync(Of ImportMediaMyriadTask)(dbMyriad.FileLocations, dbMyriad.DatabaseName, .CurrentTaskMyriadUser.Value, Nothing, 0, True)

                ' Nothing has been registered or reserved yet, so this failure needs no cleanup.
                If importTask Is Nothing Then
                    ExitMethod("Failed to create ImportMediaMyriadTask")
                    Return New UploadAndImportResult With {.FailMessage = "Failed to create ImportMediaMyriadTask"}
                End If

                ' Add this task into the task manager
                Dim result2 As BooleanResult = Await .TaskManager.AddNewTaskAsync(importTask)
                If Not result2.Result Then
                    ExitMethod("Failed to add ImportMediaMyriadTask to Task Manager")
                    ' The task manager's BooleanResult is passed into the response so its failure
                    ' details reach the caller.
                    Return New UploadAndImportResult(result2)
                End If

                ' Reserve the media ID for imports
                Dim bReserved As Boolean = False
                Dim status = Await dbMyriad.Media.ReadItemStatusAsync(mediaId.Value, True)
                ' Reserves only when there is no status or the item is not Imported and its
                ' TotalLength is negative; an item already Imported, or one that isn't Imported
                ' but has a length of zero or more, is left as it is and bReserved stays False.
                If status Is Nothing OrElse (status.ItemStatus <> MediaItem.ItemStatusFlags.Imported AndAlso status.TotalLength < TimeSpan.Zero) Then
                    If Not Await dbMyriad.Media.ReserveItemAsync(mediaId.Value, MediaItem.ItemStatusFlags.Imported, Nothing, Nothing, Nothing, Nothing, Nothing, True) Then
                        Append(String.Format("Failed to reserve Media ID {0} for import", mediaId))
                        Return New UploadAndImportResult With {.FailMessage = String.Format("Failed to reserve Media ID {0} for import", mediaId)}
                    Else
                        ' Records that this call made the reservation, so the cleanup paths
                        ' release only what this call reserved.
                        bReserved = True
                    End If
                End If

                ' Create path for uploaded files & folder (to avoid clashes)
                Dim UploadFolder As String = Path.Combine(.RESSettings.StagingDirectory, "UploadedFiles")
                ' The "N" format gives 32 hex digits with no hyphens, so each request gets its own
                ' folder, and deleting the source folder after import affects only this upload.
                UploadFolder = Path.Combine(UploadFolder, Guid.NewGuid.ToString("N"))
                Try

                    ' Create upload directory if it doesn't exist
                    If Not Directory.Exists(UploadFolder) AndAlso Not SharedMethods.CreateDirectory(UploadFolder, True) Then
                        ' Cleanup goes in this order: remove the task, then release the
                        ' reservation.
                        Await .TaskManager.RemoveTaskAsync(importTask.TaskGuid) ' Removes the task guid from the Task Manager
                        If bReserved Then Await dbMyriad.Media.ReleaseReservedItemAsync(mediaId.Value, True)
                        ExitMethod("Failed to create upload directory " & UploadFolder)
                        Return New UploadAndImportResult With {.FailMessage = GeneralResources.FailedToCreateUploadDirectoryText}
                    End If

                    ' Save the uploaded file
                    Dim item As New MultipartFormDataStreamProvider(UploadFolder)
                    ' The provider writes each file part into UploadFolder under a generated name,
                    ' and the client's name stays in the Content-Disposition header.
                    Await Request.Content.ReadAsMultipartAsync(item)

                    ' Iterate through saved files building the staged media list
                    Dim stagedFiles As New List(Of String)
                    For Each fileData As MultipartFileData In item.FileData
                        ' The client's file name usually comes quoted, so the quotes are stripped
                        ' before it is used as a path.
                        Dim fname As String = fileData.Headers.ContentDisposition.FileName.Trim("""")
                        Dim sFrom As String = fileData.LocalFileName
                        ' Path.GetFileName drops any directory part of the client name, so the
                        ' file is placed directly in UploadFolder.
                        Dim sNewName As String = Path.Combine(UploadFolder, Path.GetFileName(fname))
                        ' If two parts share a name the later one replaces the earlier, and that
                        ' name then appears twice in stagedFiles.
                        If File.Exists(sNewName) Then File.Delete(sNewName)
                        File.Move(sFrom, sNewName)
                        stagedFiles.Add(sNewName)
                    Next fileData

                    ' Find the first importable file
                    Dim sImportFile As String = Nothing
                    ' Files are checked in upload order and the first non-EDL file wins; the files
                    ' that remain are not touched here.
                    For Each filename In stagedFiles
                        ' Ignore EDL files
                        Dim ft = MultimediaMethods.GetAudioFormatTypeFromFileExtension(filename)
                        If ft <> AudioFormat.FormatTypeEnum.EDL Then
                            sImportFile = filename
                            Exit For
                        End If
                    Next

                    ' Remove task and return if we have nothing to import
                    If sImportFile Is Nothing Then
                        Await .TaskManager.RemoveTaskAsync(importTask.TaskGuid)
                        If bReserved Then Await dbMyriad.Media.ReleaseReservedItemAsync(mediaId.Value, True)
                        ExitMethod("No importable audio files found in upload")
                        Return New UploadAndImportResult With {.FailMessage = GeneralResources.NoImportableAudioFilesFoundInUploadText}
                    End If

                    ' Add original file details
                    Dim iDictionary As New Dictionary(Of String, String)
                    ' These details exist only for the metric, so an error reading them is ignored
                    ' and the event is just sent without them.
                    Try
                        iDictionary("originalFileExtension") = Path.GetExtension(sImportFile)
                        iDictionary("originalFileSize") = ModGeneral.ToInvariantString(sImportFile.GetFileLength())
                    Catch ex As Exception
                    End Try

                    ' Create import params
                    .SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.MediaImport, String.Format("Importing uploaded Media file '{0}' into {1} by task", sImportFile, mediaId))
                    ' Combines the flags with Or; None adds nothing, so the import both imports
                    ' the media and purges related import files.
                    Dim importParams = New MyriadMedia.ImportMediaFileParams(MyriadDatabaseCore6.MyriadMedia.ImportMediaFileParams.ImportFlags.None Or _
                                                                             MyriadDatabaseCore6.MyriadMedia.ImportMediaFileParams.ImportFlags.ImportMedia Or _
                                                                             MyriadDatabaseCore6.MyriadMedia.ImportMediaFileParams.ImportFlags.PurgeRelatedImportFiles)
                    ' A supplied itemType is forced on the import even when the caller also gave a
                    ' mediaId.
                    If itemType.HasValue Then importParams.Settings.ForceItemType = itemType.Value

                    ' Associate the Media Id and the filename with the import task
                    Dim parms = New ImportMediaMyriadTask.ImportMediaTaskParams() With
                        {
                            .Filename = sImportFile,
                            .MediaId = mediaId.Value,
                            .ImportParams = importParams,
                            .DeleteSourceFileOnSuccess = True,
                            .DeleteSourceFolderOnSuccess = True
                        }

                    ' Prepare task and start it
                    Dim preparedOK = Await importTask.PrepareTaskAsync(parms, .TaskManager)
                    ' The prepare result is returned as it is so its failure reason reaches the
                    ' caller.
                    If Not preparedOK.Result Then
                        Await .TaskManager.RemoveTaskAsync(importTask.TaskGuid)
                        If bReserved Then Await dbMyriad.Media.ReleaseReservedItemAsync(mediaId.Value, True)
                        ExitMethod("Failed to prepare task")
                        Return New UploadAndImportResult(preparedOK)
                    End If

                    ' Start the task
                    Dim startedOK = importTask.StartTask()

                    ' Send metric
                    iDictionary("SourceType") = "MediaFile"
                    ' The event is tracked before the start result is checked, so failed starts
                    ' are counted as well.
                    SharedInstance.SharedMetrics.TrackEvent("UploadAndImport", iDictionary, Nothing)

                    ' Check if started OK
                    If Not startedOK.Result Then
                        Await .TaskManager.RemoveTaskAsync(importTask.TaskGuid)
                        If bReserved Then Await dbMyriad.Media.ReleaseReservedItemAsync(mediaId.Value, True)
                        ExitMethod("Failed to start task")
                        Return New UploadAndImportResult(startedOK)
                    End If

                    ' Return success
                    ExitMethod("Success: Task Guid: " + importTask.TaskGuid.ToString)
                    ' Returns the task Guid for progress tracking and the media ID actually used,
                    ' which matters when it was found from itemType.
                    Return New UploadAndImportResult(importTask.TaskGuid, mediaId.Value)
                Catch ex As Exception
                    ' Any exception in the upload block runs the same cleanup as the explicit
                    ' failure paths.
                    .TaskManager.RemoveTaskAsync(importTask.TaskGuid)
                    If bReserved Then dbMyriad.Media.ReleaseReservedItemAsync(mediaId.Value, True)
                    Dim sError As String = ReportError("saving the supplied files to the staging folder", ex, True, False)
                    ExitMethod(sError)
                    ' The error text and the exception go back in the result instead of the
                    ' exception being rethrown.
                    Return New UploadAndImportResult(sError, ex)
                End Try
            End With

        End Function

#End Region



    End Class


End Namespace
