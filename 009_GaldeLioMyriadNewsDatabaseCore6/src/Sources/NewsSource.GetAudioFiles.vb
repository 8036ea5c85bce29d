' Finds news audio not yet handled, on an FTP server or in a local folder tree, downloads each new
' file and passes it to audio processing; it also attaches images to stories.
' GetNewAudioFilesAsync is the entry point: it checks the audio configuration, then picks the FTP
' or folder scan from the text source type. Both scans build a size-and-name key for each file,
' skip keys the configuration reports as already processed, then call DownloadAudioFileAsync
' before ProcessAudioAsync. Both update the progress caption and percentage and check
' CheckForNewStoriesCts for cancellation. AddImageToStoryAsync optionally shrinks an image before
' storing it as a story attachment.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Capture
Imports GaldeLio.MyriadNewsDatabaseCore6.Converters
Imports GaldeLio.MyriadNewsDatabaseCore6.News
Imports GaldeLio.MyriadNewsDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.News.FtpUploads
Imports GaldeLio.MyriadNewsDatabaseCore6.News.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.News.TextConverters
Imports FluentFTP

Namespace Sources
Partial Public Class NewsSource
    Implements INotifyPropertyChanged, IDisposable, IProgress(Of FtpProgress)
#Region "Private Methods"
    ''' <summary>
    ''' Returns one RemoteAttachment for each FTP file whose key is not yet processed. The list is
    ''' empty when no FTP client can be obtained or nothing new is found.
    ''' </summary>
    Private Async Function GetAllAudioFilesFromInternetAsync() As Task(Of List(Of RemoteAttachment))
        ___BRDebug.EnterMethod2(DebugMode.News, "", "GetAllAudioFilesFromInternetAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Capture\Sources\NewsSource.vb", 1174)

        Dim aryAttachments As New List(Of RemoteAttachment)

        'Scan Ftp for files
        Dim blnOK As Boolean = Await EnsureFtpClientAsync()

        If Not blnOK Then
            'No FTP client
            ___BRDebug.ExitMethod2(DebugMode.News, "no FTP client", "GetAllAudioFilesFromInternetAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Capture\Sources\NewsSource.vb", 1179)
            Return aryAttachments
        End If

        Dim aryFiles As New List(Of FtpListItem)

        ' EnumFtpAudioFiles fills aryFiles in place; the loop below only sees what it adds.
        Await EnumFtpAudioFiles(Nothing, aryFiles)

        Dim intItemsProcessed As Integer = 0

        For Each objFile In aryFiles
            ' Size comes first, so a file that is replaced by one of a different length gets a new
            ' key. For example, a 1024-byte file at /news/a.mp3 gives "1024:/news/a.mp3".
            Dim strFilenameSizeKey As String = String.Format("{0}:{1}", objFile.Size, objFile.FullName)

            If Not Configuration.AlreadyProcessedAudio(strFilenameSizeKey) Then
                Dim objRemoteAttachment As New RemoteAttachment

                With objRemoteAttachment
                    ' The listing's full name is relative to the configured base path, so the two
                    ' are joined to form the download location.
                    .RemoteLocation = Configuration.BasePath + objFile.FullName
                    .UniqueReference = strFilenameSizeKey
                    .ExternalReference = objFile.Name 'For alert string to user
                    .MimeType = NewsDbCoreShared.MimeTypeFromExtension(IO.Path.GetExtension(objFile.FullName))
                End With

                ' The attachment is added before the cancellation check. After cancellation, each
                ' remaining new file is still returned, but it is not downloaded or processed.
                aryAttachments.Add(objRemoteAttachment)

                Progress.MultiLineCaption = String.Format(GeneralResources.DownloadingAudioValueText, objRemoteAttachment.ExternalReference)

                ' Jumping to Skip still advances the progress counter, so the bar reaches 100 even
                ' when work is skipped.
                If CheckForNewStoriesCts.IsCancellationRequested Then GoTo Skip

                Await DownloadAudioFileAsync(objRemoteAttachment)

                'Now Process this audio
                Await ProcessAudioAsync(objRemoteAttachment)
            End If

Skip:
            intItemsProcessed += 1
            ' The loop only runs when aryFiles has items, so Count is never zero here. For
            ' example, 2 of 4 files gives (2/4)*100 = 50.
            Progress.CurrentActionProgress = (intItemsProcessed / aryFiles.Count) * 100
        Next

        ___BRDebug.ExitMethod2(DebugMode.News, "", "GetAllAudioFilesFromInternetAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Capture\Sources\NewsSource.vb", 1223)

        Return aryAttachments
    End Function

    ''' <summary>
    ''' Scans the configured audio folder and its scannable subfolders, then processes new files
    ''' with an allowed extension. An attachment is returned only after it has been downloaded and
    ''' processed.
    ''' </summary>
    Private Async Function GetAllAudioFilesInFolderAsync() As Task(Of List(Of RemoteAttachment))
        'Scan Local folder for files

        'Get a list of all the folders
        Dim aryAttachments As New List(Of RemoteAttachment)
        Dim aryFiles As New List(Of String)

        Dim strFolderPath As String = Configuration.FullAudioPath

        ' This enumeration is outside any Try, so a missing or unreadable root folder ends the
        ' method with an exception.
        Dim aryFolderNames = System.IO.Directory.EnumerateDirectories(strFolderPath, "*").ToList

        'Remove any that cannot be scanned
        For i = aryFolderNames.Count - 1 To 0 Step -1
            If Not Configuration.AudioConfiguration.CanScanFolder(New IO.DirectoryInfo(aryFolderNames(i)).Name) Then
                aryFolderNames.RemoveAt(i)
            End If
        Next

        For Each strFolderName In aryFolderNames
            ' Cancellation during the folder scan throws. During the file loop below it just
            ' leaves the loop and returns what was gathered so far.
            CheckForNewStoriesCts.Token.ThrowIfCancellationRequested()

            Try
                Progress.MultiLineCaption = String.Format(GeneralResources.ScanningValueForAudioEllipsisText, New IO.DirectoryInfo(strFolderName).Name)

                'Get Files in this folder
                aryFiles.AddRange(IO.Directory.EnumerateFiles(strFolderName, $"{Configuration.AudioConfiguration.ModAudioFilename.Prefix}*{Configuration.AudioConfiguration.ModAudioFilename.Suffix}"))
            Catch ex As Exception
                ' A subfolder that fails is logged and skipped, so one bad folder does not stop
                ' the scan.
                AddToLog(String.Format(GeneralResources.ErrorScanningDirectoryColonText, strFolderName, ex.Message))
            End Try
        Next

        'Get Files in this folder
        Progress.MultiLineCaption = NewsResources.ScanningForAudioEllipsisText
        ' Root-folder files are matched with "*" rather than the prefix/suffix pattern used for
        ' subfolders. The extension check below is what filters them.
        aryFiles.AddRange(System.IO.Directory.EnumerateFiles(strFolderPath, "*"))

        Dim intItemsProcessed As Integer = 0

        For Each strFile In aryFiles
            If CheckForNewStoriesCts.Token.IsCancellationRequested Then Exit For

            'just verify that this is a file
            Dim objFileInfo As New IO.FileInfo(strFile)

            If Not Configuration.AudioConfiguration.IsAllowedAudioExtension(objFileInfo.Extension) Then GoTo Skip
            ' Unlike the FTP key, this uses only the file name without its folder. Two same-sized
            ' files with the same name in different subfolders therefore share one key.
            Dim strFilenameSizeKey As String = String.Format("{0}:{1}", objFileInfo.Length, objFileInfo.Name)

            If Not Configuration.AlreadyProcessedAudio(strFilenameSizeKey) Then
                Progress.MultiLineCaption = String.Format(NewsResources.CheckingValueEllipsisText, IO.Path.GetFileName(strFile))

                Dim objRemoteAttachment As New RemoteAttachment

                With objRemoteAttachment
                    .RemoteLocation = strFile
                    ' A local file still goes through DownloadAudioFileAsync, which is given a
                    ' temp path with the original extension as its target.
                    .LocalTempLocation = GetTempFilename(objFileInfo.Extension)
                    .UniqueReference = strFilenameSizeKey
                    .ExternalReference = objFileInfo.Name 'For alert string to user
                End With

                Await DownloadAudioFileAsync(objRemoteAttachment)

                'Now Process this audio
                Await ProcessAudioAsync(objRemoteAttachment)

                aryAttachments.Add(objRemoteAttachment)
            End If

Skip:
            intItemsProcessed += 1
            Progress.CurrentActionProgress = (intItemsProcessed / aryFiles.Count) * 100
        Next

        Return aryAttachments
    End Function

    ''' <summary>
    ''' Runs only when the audio source type is AudioFiles with a configuration and at least one
    ''' import extension. The lists returned by the scans are discarded; their effect comes from the
    ''' download and processing calls made for each file.
    ''' </summary>
    Private Async Function GetNewAudioFilesAsync() As Task
        ___BRDebug.EnterMethod2(DebugMode.News, "", "GetNewAudioFilesAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Capture\Sources\NewsSource.vb", 1310)

        If Configuration.AudioConfigurationType <> NewsSourceAudioBase.AudioSourceTypeEnum.AudioFiles OrElse Configuration.AudioConfiguration Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.News, "Audio Configuration is null or not set to AudioFiles", "GetNewAudioFilesAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Capture\Sources\NewsSource.vb", 1313)
            Return
        End If

        If Not Configuration.AudioConfiguration.ImportAudioFilenameExtensions.Any Then
            ___BRDebug.ExitMethod2(DebugMode.News, "No audio file extensions in Configuration", "GetNewAudioFilesAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Capture\Sources\NewsSource.vb", 1318)
            Return
        End If

        ' No text source and RSS feeds import no separate audio. Both FTP text types use the FTP
        ' scan, and both folder types use the folder scan.
        Select Case Configuration.TextConfigurationType
            Case NewsSourceTextBase.TextSourceTypeEnum.None
                'We cannot assign text, so there is no point in importing audio
                'Disabled
            Case NewsSourceTextBase.TextSourceTypeEnum.RssFeed 'RSS Feeds deliver text and audio. No point in importing audio separately
                'Disabled
            Case NewsSourceTextBase.TextSourceTypeEnum.AudioFtp
                Await GetAllAudioFilesFromInternetAsync()
            Case NewsSourceTextBase.TextSourceTypeEnum.Folder
                Await GetAllAudioFilesInFolderAsync()
            Case NewsSourceTextBase.TextSourceTypeEnum.Ftp
                Await GetAllAudioFilesFromInternetAsync()
            Case NewsSourceTextBase.TextSourceTypeEnum.AudioFolder
                'Use the audio folder for files. 
                'Use audio folder file locations for text files
                Await GetAllAudioFilesInFolderAsync()
        End Select
    End Function

    ''' <summary>
    ''' Returns True only when the image was stored against the story. Returns False if images are
    ''' disabled, the story is missing, the file does not exist, or any step throws; thrown errors
    ''' are logged.
    ''' </summary>
    Private Async Function AddImageToStoryAsync(imageFile As String, story As Story) As Task(Of Boolean)
        If Not NewsDatabase.DatabaseSettings.AllowImages Then Return False
        'For the moment we just store it in the database as an attachment, but it could later be used to store on the computer's file system, to display in a separate folder.
        If story Is Nothing OrElse Not IO.File.Exists(imageFile) Then Return False

        Try
            Dim objSettings = NewsDatabase.DatabaseSettings

            ' The source image is recorded in _TempFiles alongside any scaled copy made below.
            _TempFiles.Add(imageFile)

            Dim blnZoom As Boolean = False

            ' Without a size limit, PNG and JPEG files go straight to storage and other formats
            ' are opened. With a limit, every image is opened so its size can be checked.
            If Not objSettings.RestrictImageSize Then
                'Check type as it doesn't matter whether we scale these, or not
                Select Case IO.Path.GetExtension(imageFile).ToLower
                    Case ".png", ".jpg", ".jpeg"
                        'Not Scaled
                    Case Else
                        'We can zoom in on this because it is jpeg or png later on because it is in the wrong format
                        blnZoom = True
                End Select
            Else
                blnZoom = True
            End If

            Dim strFile As String = imageFile
            Dim strFileTemp As String = Nothing

            If blnZoom Then
                Using objImage = Image.FromFile(imageFile)
                    Dim blnScale As Boolean = False
                    Dim dblScale As Double = 1

                    If objSettings.RestrictImageSize Then
                        If objImage.Width > objSettings.MaxImageWidth OrElse objImage.Height > objSettings.MaxImageHeight Then
                            blnScale = True
                            ' The smaller ratio keeps the aspect ratio and fits both limits. For
                            ' example, a 1600x900 image with a limit of 800x600 gives Min(0.5,
                            ' 0.667) = 0.5, which yields 800x450.
                            dblScale = Math.Min(objSettings.MaxImageWidth / objImage.Width, objSettings.MaxImageHeight / objImage.Height)
                        End If
                    End If

                    ' blnScale is set only when a size limit applies and is exceeded. In every
                    ' other case strFile stays the original image, which is stored unchanged.
                    If blnScale Then
                        strFileTemp = GetTempFilename(".jpg")
                        _TempFiles.Add(strFileTemp)
                        strFile = strFileTemp

                        If dblScale <> 1 Then
                            Using objFinal = NewsDbCoreShared.ScaleImage(objImage, dblScale)
                                objFinal?.Save(strFileTemp, ImageFormat.Jpeg)
                            End Using
                        Else
                            'Just save as .jpg
                            objImage.Save(strFileTemp, ImageFormat.Jpeg)
                        End If
                    End If
                End Using
            End If

            ' The bytes are read from whichever file was chosen: the scaled JPEG copy or the
            ' original image.
            Await NewsDatabase.AddStoryImageAttachmentAsync(story.Reference, strFile, IO.File.ReadAllBytes(strFile))

            ' Only a scaled copy gets deleted here, and a failure to delete it is ignored so the
            ' attachment still counts as added.
            If strFileTemp > "" Then
                'Delete the temp file
                Try
                    GeneralEx.DFSDelete(strFileTemp)
                Catch
                End Try
            End If

            Return True
        Catch ex As Exception
            ' The story title is cut to 100 characters to keep the log line short.
            AddToLog(String.Format(NewsResources.AddAttachmentValueToNewsStoryTitleErrorText, New IO.FileInfo(imageFile).Name, ModGeneral.StringLeft(story.Title, 100), ex.Message))
            Return False
        End Try
    End Function
#End Region
End Class
End Namespace
