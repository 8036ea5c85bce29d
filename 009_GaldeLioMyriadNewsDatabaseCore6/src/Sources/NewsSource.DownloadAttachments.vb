' Downloads story attachments and audio files into temporary local files and records each local
' path on its attachment object for later use. The source type is chosen by URL prefix or URI
' scheme. HTTP(S) goes through the shared HttpController, FTP/SFTP goes through a FluentFTP
' client, and story attachments with any other prefix are copied as file paths.
' EnsureFtpClientAsync lazily creates and connects the shared FTP client, and the audio path calls
' it before each FTP transfer. Errors are caught for each file and logged rather than thrown, so
' one bad attachment does not stop the others.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports GaldeLio.Common6.General
Imports GaldeLio.Common6.HTTP
Imports GaldeLio.MyriadDatabaseCore6.News
Imports HtmlAgilityPack

Namespace Sources
	Partial Public Class NewsSource
		Implements INotifyPropertyChanged, IDisposable, IProgress(Of FluentFTP.FtpProgress)

		''' <summary>
		''' Runs only when the story object exists. Each attachment gets its own temp file.
		''' LocalTempLocation is set only after a transfer succeeds, so a failed attachment keeps no
		''' local path.
		''' </summary>
		Private Async Function DownloadStoryAttachmentFilesAsync(storyInfo As NewStoryInfo) As Task
			'Download files if needed
			If storyInfo?.StoryObject Is Nothing Then Return

			For Each attachment In storyInfo.Attachments
				Dim filename As String

				Dim extension As String = ".tmp"
				' The mime type takes priority over the remote file's extension. For example, an
				' empty MimeType with a RemoteLocation ending in "report.pdf" gives ".pdf", and an
				' extensionless location falls back to ".tmp".
				If String.IsNullOrWhiteSpace(attachment.MimeType) Then
					extension = Path.GetExtension(attachment.RemoteLocation)
				Else
					extension = NewsDbCoreShared.ExtensionFromMimeType(attachment.MimeType)
				End If
				If extension = "" Then extension = ".tmp"
				filename = GetTempFilename(extension)
				' Registered before the download, so the temp file is tracked even when the
				' transfer fails.
				_TempFiles.Add(filename)

				Dim source = attachment.RemoteLocation
				Try
					If source.StartsWith("ftp://", StringComparison.InvariantCultureIgnoreCase) OrElse
					   source.StartsWith("sftp://", StringComparison.InvariantCultureIgnoreCase) Then
						Dim fn As String = IO.Path.GetFileName(source)
						fn = fn.Replace("  ", " ")

						' The server path is taken from the URI and unescaped, so "%20" becomes a
						' space. The token lets a cancelled check abort the transfer.
						Dim status = Await FtpClient.DownloadFile(filename, Uri.UnescapeDataString(New Uri(source).AbsolutePath), , , , Me.CheckForNewStoriesCts.Token).ConfigureAwait(False)

						' A Failed status is turned into an exception so it reaches the same catch
						' and logging as other errors.
						If status = FluentFTP.FtpStatus.Failed Then
							Throw New FluentFTP.Exceptions.FtpException(FtpClient.LastReply.ErrorMessage)
						End If

					ElseIf source.StartsWith("http://", StringComparison.InvariantCultureIgnoreCase) Then
						Using response As HttpResponseMessage = Await HttpController.Instance.GetAsync(source).ConfigureAwait(False)
							Using fileStream As FileStream = New FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.None)
								Await response.Content.CopyToAsync(fileStream).ConfigureAwait(False)
							End Using
						End Using

					ElseIf source.StartsWith("https://", StringComparison.InvariantCultureIgnoreCase) Then
						Using response As HttpResponseMessage = Await HttpController.Instance.GetAsync(source).ConfigureAwait(False)
							Using fileStream As FileStream = New FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.None)
								Await response.Content.CopyToAsync(fileStream).ConfigureAwait(False)
							End Using
						End Using

					Else
						' Any other source is treated as a local or network file path.
						File.Copy(attachment.RemoteLocation, filename)
					End If

					attachment.LocalTempLocation = filename
				Catch ex As Exception
					Try
						' Failures for common image extensions are not logged, and ToLower makes
						' ".JPG" match too. The surrounding Try keeps an error raised while
						' building the log message, such as in the story cast, from escaping the
						' loop.
						Dim extToCheck As String = Path.GetExtension(source).ToLower
						Select Case extToCheck
							Case ".jpg", ".bmp", ".png", ".gif"
							'We do nothing - images are silently ignored
							Case Else
								AddToLog(String.Format(My.Resources.NewsResources.ErrorOccurredDownloadingAttachmentForStoryErrorText, source, CType(storyInfo.StoryObject, NewsItemBase).Title, ex.Message))
						End Select
					Catch
					End Try
				End Try
			Next
		End Function

		Private Async Function DownloadAudioFileAsync(remoteFile As RemoteAttachment) As Task
			Dim tempFilename As String = GetTempFilename(Path.GetExtension(remoteFile.RemoteLocation))
			___BRDebug.EnterMethod2(, String.Format("Download audio file: {0} to {1}", remoteFile.RemoteLocation, tempFilename))

			'If selected audio file is a URI, try to download it to our temporary directory
			Try
				Dim uri As New Uri(remoteFile.RemoteLocation)
				' Uri.Scheme is lower case, so this match ignores the case of the location. A
				' relative or malformed location makes the Uri constructor throw, and that error
				' is logged below.
				If {"http", "https"}.Contains(uri.Scheme) Then
					Progress.MultiLineCaption = String.Format(Localisation.My.Resources.GeneralResources.DownloadingAudioValueEllipsisText, IO.Path.GetFileName(remoteFile.RemoteLocation))
					Using response As HttpResponseMessage = Await HttpController.Instance.GetAsync(remoteFile.RemoteLocation, CheckForNewStoriesCts.Token).ConfigureAwait(False)
						Using fileStream As FileStream = New FileStream(tempFilename, FileMode.Create, FileAccess.Write, FileShare.None)
							Await response.Content.CopyToAsync(fileStream).ConfigureAwait(False)
						End Using
					End Using
				ElseIf {"ftp", "sftp"}.Contains(uri.Scheme) Then
					' A False result means the check was cancelled or the connect failed and was
					' already logged. It becomes an exception so the download is abandoned through
					' the catch.
					Dim connectInfo As Boolean = Await EnsureFtpClientAsync().ConfigureAwait(False)
					If connectInfo = False Then Throw New FluentFTP.Exceptions.FtpException(String.Format(Localisation.My.Resources.GeneralResources.CouldNotDownloadFileValueErrorText, remoteFile.RemoteLocation))

					Progress.MultiLineCaption = String.Format(Localisation.My.Resources.GeneralResources.DownloadingAudioValueEllipsisText, IO.Path.GetFileName(remoteFile.RemoteLocation))
					' Passing Me sends FluentFTP progress reports to this class's IProgress
					' implementation.
					Dim status = Await _FtpClient.DownloadFile(tempFilename, Uri.UnescapeDataString(uri.AbsolutePath), , , Me, CheckForNewStoriesCts.Token).ConfigureAwait(False)
					If status = FluentFTP.FtpStatus.Failed Then Throw New FluentFTP.Exceptions.FtpException(_FtpClient.LastReply.ErrorMessage)
				ElseIf uri.Scheme = "file" Then
					Progress.MultiLineCaption = String.Format(My.Resources.NewsResources.CopyingAudioValueEllipsisText, remoteFile.RemoteLocation)
					File.Copy(remoteFile.RemoteLocation, tempFilename)
				End If
				remoteFile.LocalTempLocation = tempFilename
			Catch ex As Exception
				' Errors raised while the check is being cancelled are not logged.
				If CheckForNewStoriesCts.IsCancellationRequested = False Then
					AddToLog(String.Format(My.Resources.NewsResources.DownloadingStoryAttachmentValueErrorText, remoteFile.RemoteLocation, ex.Message))
					___BRDebug.AppendException2(ex)
				End If
			End Try
			___BRDebug.ExitMethod2()
		End Function

		''' <summary>
		''' Returns True only when the shared client is connected on exit. False means the check was
		''' cancelled before connecting, or Connect threw.
		''' </summary>
		Friend Async Function EnsureFtpClientAsync() As Task(Of Boolean)
			Dim returnValue As Boolean = False
			' The client is created once, with Configuration.BasePath as its host, and then
			' reused.
			If _FtpClient Is Nothing Then
				_FtpClient = New FluentFTP.AsyncFtpClient(Configuration.BasePath)
			End If

			' Credentials are reapplied on every call, so configuration changes take effect at the
			' next connect.
			If Configuration.RequireCredentials Then
				_FtpClient.Credentials = Configuration.Credentials
			Else
				_FtpClient.Credentials = Nothing
			End If

			If _FtpClient.IsConnected = False Then
				Progress.MultiLineCaption = Localisation.My.Resources.GeneralResources.ConnectingEllipsisText
				Try
					If CheckForNewStoriesCts.IsCancellationRequested = False Then
						Await _FtpClient.Connect(CheckForNewStoriesCts.Token).ConfigureAwait(False)
						returnValue = True
					End If
				Catch ex As Exception
					' The caption is cleared so the connecting text does not remain after a
					' failure.
					Progress.MultiLineCaption = Nothing
					AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.CouldNotConnectToRemoteHostValueErrorText, _FtpClient.Host, ex.Message))
				End Try
			Else
				returnValue = True
			End If
			Return returnValue
		End Function

	End Class
End Namespace
