' Accepts a session list file uploaded as multipart HTTP content, saves it in a staging folder for
' the remote session and returns a summary of the media it would import. The request passes
' through a fixed order of steps: session lookup, option check, storage check, writing the file
' with progress events, then the MediaImporter run. Files ending in ".m1" are read through
' LoadMusic1DatabaseAsync, with the song and link flags choosing the record types. Any other file
' goes to the importer's AddFilesAsync. Failures come back as an ObjectResult carrying a message
' and are not thrown.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Http
Imports System.Web.Http.Description
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaImportWizard
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core

Namespace Connections.Api
    Partial Public Class MediaController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' Imports a Session List file and returns a MediaImportSummary item with the STAGED items.
        ''' The returned ID must be used in the ImportFromSummary commands
        ''' </summary>
        ''' <param name="sessionId">The Remote Session ID</param>
        ''' <param name="importSongs">Import Songs</param>
        ''' <param name="importLinks">Import Links</param>
        ''' <param name="updateExistingMediaMode">Update Existing Media Mode</param>
        <HttpPost>
        <ApiExplorerSettings(IgnoreApi:=True)>
        Async Function UploadImportSessionListFile(<FromUri> sessionId As String, <FromUri> importSongs As Boolean, <FromUri> importLinks As Boolean,
                        <FromUri> Optional updateExistingMediaMode As Boolean = False) As Task(Of ObjectResult(Of MediaImportSummary))

            ___BRDebug.EnterMethod2(, "")
            Dim remoteClient As RemoteConnection = Nothing

            ' Any exception while finding the session is reported as not authenticated, and
            ' nothing else in the request is read.
            Try
                remoteClient = RemoteConnectionManager.GetFromSessionId(sessionId)
                remoteClient.UpdateMessageReceivedDate()
            Catch ex As Exception
                ___BRDebug.ExitMethod2(, $"No remote connection for Session Id {sessionId}")
                Return New ObjectResult(Of MediaImportSummary)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            End Try

            ' This check runs before any storage or body work. The two flags are used again only
            ' on the ".m1" path, so other files ignore which of them is set.
            If importSongs = False AndAlso importLinks = False Then
                ___BRDebug.ExitMethod2(, $"Nothing to import")
                Return New ObjectResult(Of MediaImportSummary)(Nothing, My.Resources.PlayoutStringResources.NothingToImportText)
            End If

            If Await remoteClient.MyriadDatabase.Media.CheckHasAvailableMediaStorageAsync = False Then
                ___BRDebug.ExitMethod2(, $"No available Media Storage")
                Return New ObjectResult(Of MediaImportSummary)(Nothing, My.Resources.PlayoutStringResources.ImportFileCouldNotBeStagedAsYouHaveRunOutAvailableSpaceText)
            End If

            ' These are declared outside the Try so that the Finally block can dispose the stream
            ' and detach the handler on every exit path.
            Dim disposedHandler As ReadWriteProgressStream.DisposedEventHandler = Nothing
            Dim fileUploadStream As ReadWriteProgressStream = Nothing
            Dim fileNameText As String = Nothing

            Try
                ' Each session gets its own subfolder of the staging directory, named by its
                ' session id. Uploads from different sessions therefore cannot overwrite each
                ' other.
                Dim tempFile As String = Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, sessionId)
                If Directory.Exists(tempFile) = False Then
                    Directory.CreateDirectory(tempFile)
                End If

                ' The whole multipart body is buffered in memory. Only the first part is used, and
                ' any further parts are ignored.
                Dim provider As MultipartMemoryStreamProvider = New MultipartMemoryStreamProvider
                Await Me.Request.Content.ReadAsMultipartAsync(provider)

                Dim file As HttpContent = provider.Contents.FirstOrDefault
                If file Is Nothing Then
                    ___BRDebug.ExitMethod2(, $"No file supplied")
                    Return New ObjectResult(Of MediaImportSummary)(Nothing, My.Resources.GeneralResources.NoFileSuppliedText)
                End If

                ' The quotes around the Content-Disposition file name are trimmed, and
                ' Path.GetFileName drops any folder part. For example, "\"C:\\x\\list.m1\""
                ' becomes list.m1, so the file always lands inside the session folder.
                fileNameText = Path.GetFileName(file.Headers.ContentDisposition.FileName.Trim({Chr(34)}))
                tempFile = Path.Combine(tempFile, fileNameText)

                remoteClient.AddToLog(String.Format(My.Resources.GeneralResources.ReceivingFile0To1Text, fileNameText, tempFile))

                ' The transfer state is registered on the client before the copy starts, so
                ' progress can be reported against it.
                Dim fileTransfer As RemoteFileTransferState = New RemoteFileTransferState With {.Status = RemoteFileTransferState.StatusEnum.Transferring, .MediaTitle = fileNameText,
                            .Transfer = New MediaFileUpload}

                ___BRDebug.Append($"Adding file transfer")
                Await remoteClient.AddFileTransferAsync(fileTransfer)
                disposedHandler = AddressOf Connections.Api.MediaController.FileTransferProgress_Dispose

                ___BRDebug.Append($"Reading FileStream")
                Await remoteClient.SetTransferStatusAsync(fileTransfer, RemoteFileTransferState.StatusEnum.Transferring)

                ' FileMode.Create replaces an earlier upload with the same name in this session
                ' folder. FileShare.None keeps the file locked while it is written.
                Using localFileStream As FileStream = New FileStream(tempFile, FileMode.Create, FileAccess.Write, FileShare.None)
                    ' CInt throws OverflowException for a Content-Length above Integer.MaxValue.
                    ' The outer Catch reports that like any other failure.
                    fileUploadStream = New ReadWriteProgressStream(localFileStream, True, CInt(Me.Request.Content.Headers.ContentLength))
                    AddHandler fileUploadStream.WriteProgress, AddressOf Connections.Api.MediaController.FileTransferProgress_Write
                    AddHandler fileUploadStream.Disposed, disposedHandler

                    ' The Using block closes the staged file before the importer opens it by path
                    ' below.
                    Await file.CopyToAsync(fileUploadStream)

                    ___BRDebug.Append($"Total Bytes Read: {fileUploadStream.Length}. Finalising upload")
                    remoteClient.AddToLog($"Finished receiving {fileUploadStream.Length} bytes for '{fileNameText}'")
                End Using

                ' The importer is built with the station, profile and current user.
                ' InitialiseAsync must finish before items are added or set.
                Dim stationInfo As StationInfo = remoteClient.MyriadDatabase.GetStationInfo(remoteClient.StationId)
                Dim importWizard As MediaImporter = New MediaImporter(remoteClient.MyriadDatabase, My.Application.SharedSettings.ProfileName, stationInfo,
                                                                      remoteClient.MyriadDatabase.CurrentUser, updateExistingMediaMode)

                Await importWizard.InitialiseAsync

                ' The extension check ignores case, so "LIST.M1" also takes the Music1 path.
                If fileNameText.EndsWith(".m1", StringComparison.InvariantCultureIgnoreCase) Then
                    ' Legacy M1Database file
                    Dim m1Items As List(Of MediaImportItem) = Await Me.LoadMusic1DatabaseAsync(importSongs, importLinks, tempFile)
                    importWizard.SetItems(m1Items)
                Else
                    Dim itemCount As IntegerResult = Await importWizard.AddFilesAsync({tempFile}, True, Nothing)
                End If

                Await importWizard.CreateSummaryAsync(MediaImporter.CreateSummaryEnum.All, True, False, True)
                ' Index 0 takes the first summary that CreateSummaryAsync produced.
                Dim summary As MediaImportSummary = importWizard.GetSummary(0)

                Return New ObjectResult(Of MediaImportSummary)(summary)
            Catch ex As Exception
                ' The exception itself is reported so the log and the reply share one message
                ' and hex code. ToString("X8") gives eight digits; for example, -2147467259
                ' becomes 80004005.
                remoteClient.AddToLog(String.Format(My.Resources.GeneralResources.UploadOfFileValueFailedText, fileNameText, ex.Message), , RemoteLogging.LoggingLevelEnum.Error)
                Return New ObjectResult(Of MediaImportSummary)(Nothing, String.Format(My.Resources.GeneralResources.UploadFileFailedErrorHexCodeText, fileNameText, ex.GetType.Name, ex.HResult.ToString("X8"), ex.Message))
            Finally
                ' The stream is disposed first and its Disposed handler removed afterwards, so the
                ' handler is still attached during disposal.
                If fileUploadStream IsNot Nothing Then
                    fileUploadStream?.Dispose()
                    If disposedHandler IsNot Nothing Then RemoveHandler fileUploadStream.Disposed, disposedHandler
                End If

                ___BRDebug.ExitMethod2(, "")
            End Try
        End Function


        ''' <summary>
        ''' Builds the list of record types from the flags, always Songs before Links. Both flags
        ''' set gives {Songs, Links}, and only importLinks gives {Links}. The caller rejects the
        ''' case where neither is set. EnumMSAccessProviders runs before ReadMediaAsync reads the
        ''' file named in OriginalDatabaseFile.
        ''' </summary>
        Private Async Function LoadMusic1DatabaseAsync(importSongs As Boolean, importLinks As Boolean, filename As String) As Task(Of List(Of MediaImportItem))

            Dim m1db As New Music1Database(False) With {.OriginalDatabaseFile = filename}
            m1db.EnumMSAccessProviders()

            Dim types As New List(Of Music1Database.M1TypeEnum)

            If importSongs Then
                types.Add(Music1Database.M1TypeEnum.Songs)
            End If

            If importLinks Then
                types.Add(Music1Database.M1TypeEnum.Links)
            End If

            Dim retval As List(Of MediaImportItem) = Await m1db.ReadMediaAsync(types.ToArray)

            Return retval

        End Function


    End Class


End Namespace
