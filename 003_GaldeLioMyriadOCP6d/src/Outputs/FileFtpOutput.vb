' Publishes "now playing" text files to a local path or an FTP server. On each update, every
' configured source template is filled in from the station's current items, written to a local
' temp file in the chosen encoding, then copied or uploaded to its destination. Files that the
' template refers to can be sent along with it. FTP settings are turned into a connection profile
' at startup, and a fresh connection is opened for each update and dropped at its end. Local and
' FTP destinations share one set of helpers, each of which branches on PublishToFtp.
Imports System.Net
Imports System.Threading
Imports GaldeLio.MyriadOCP6d.Formats
Imports FluentFTP

Namespace Outputs
    Public Class FileFtpOutput
        Inherits OcpOutputBase

        ''' <summary>
        ''' Suffix for the local temp file and for the remote staging copy that is renamed into
        ''' place once the upload is complete.
        ''' </summary>
        Private Const TMP_EXT As String = ".tmp"
        ''' <summary>
        ''' Suffix under which the existing destination is parked while the new copy is renamed in,
        ''' then deleted.
        ''' </summary>
        Private Const OLD_EXT As String = ".old"

        ''' <summary>
        ''' Declared WithEvents so the ValidateCertificate handler below is attached to each client
        ''' assigned here, including proxy clients.
        ''' </summary>
        Private WithEvents _ftpClient As AsyncFtpClient
        ''' <summary>
        ''' Built once by CreateFtpProfile in StartupOutput, so server, credential and encryption
        ''' changes only apply after the output is started again.
        ''' </summary>
        Private _FtpProfile As FtpProfile
        ''' <summary>
        ''' Local temp files written during updates; they are deleted in FinishOutput.
        ''' </summary>
        Private ReadOnly _TempFiles As List(Of String) = New List(Of String)
        ''' <summary>
        ''' Created already signaled in StartupOutput, so ConnectToFtpAsync goes ahead at once
        ''' unless the event has been reset.
        ''' </summary>
        Private _ConnectEvent As ManualResetEventSlim
        Private ReadOnly _UpdateInProgressSemaphore As New SemaphoreSlim(1)

        ''' <summary>
        ''' Defaults for a new output; UpdateWhenEmpty is on, and the text format shows title,
        ''' artists and notes for songs and only the title for other item types.
        ''' </summary>
        Public Sub New()
            Settings = New MyriadDatabaseCore6.OCP.Outputs.FileFtpOutputSettings()
            Settings.SimpleTextFormat = "[(<OCP_NOW_ITEMTYPE>=Song)<OCP_NOW_ITEMTITLE> by <OCP_NOW_ARTISTNAMES>...<OCP_NOW_NOTES>][(<OCP_NOW_ITEMTYPE>!=Song)<OCP_NOW_ITEMTITLE>]"
            Settings.OutputTypeReference = "File/FTP"
            Settings.UpdateWhenEmpty = True
            Settings.Name = "File/FTP"
        End Sub

        Public Overrides ReadOnly Property OutputType As MyriadDatabaseCore6.OCP.OutputTypeEnum
            Get
                Return MyriadDatabaseCore6.OCP.OutputTypeEnum.FileFtp
            End Get
        End Property

        ''' <summary>
        ''' The FTP profile and connect event are set up only when publishing to FTP; local-only
        ''' outputs never touch them.
        ''' </summary>
        Public Overrides Sub StartupOutput()
            MyBase.StartupOutput()
            If Settings.PublishToFtp Then
                _ConnectEvent = New ManualResetEventSlim(True)
                CreateFtpProfile()
            End If
        End Sub

        ''' <summary>
        ''' Drops any open FTP connection and disposes the connect event, then clears it so a later
        ''' StartupOutput creates a new one.
        ''' </summary>
        Public Overrides Sub ShutdownOutput()
            MyBase.ShutdownOutput()
            If Settings.PublishToFtp Then
                DisconnectFromFtpAsync()
                If _ConnectEvent IsNot Nothing Then
                    _ConnectEvent.Dispose()
                End If
                _ConnectEvent = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Maps the settings onto a FluentFTP profile: credentials, data connection mode, UTF-8
        ''' command encoding, host, encryption and the allowed TLS versions.
        ''' </summary>
        Private Sub CreateFtpProfile()
            _FtpProfile = New FtpProfile With {
                .Credentials = New NetworkCredential(Settings.Username, Settings.Password)
            }
            If Settings.UsePassiveMode Then
                ' PASVEX is FluentFTP's passive mode that connects to the control connection's
                ' host rather than the address given in the server's PASV reply.
                _FtpProfile.DataConnection = FtpDataConnectionType.PASVEX
            Else
                _FtpProfile.DataConnection = FtpDataConnectionType.PASV
            End If

            _FtpProfile.Encoding = Text.Encoding.UTF8

            'Assume Hostname only - check for trailing directory reference
            If Settings.FtpServer.IndexOf("/") > 0 Then
                ' Strips any path after the host, e.g. "host/pub" gives "host"; a slash at index 0
                ' does not count, so "/host" is kept whole.
                _FtpProfile.Host = Settings.FtpServer.Substring(0, Settings.FtpServer.IndexOf("/"))
            ElseIf Settings.FtpServer.IndexOf("\") > 0 Then
                _FtpProfile.Host = Settings.FtpServer.Substring(0, Settings.FtpServer.IndexOf("\"))
            Else
                _FtpProfile.Host = Settings.FtpServer
            End If

            If Settings.FtpProtocol = MyriadDatabaseCore6.OCP.Outputs.FileFtpOutputSettings.FtpProtocolEnum.Sftp Then
                ' Explicit requires TLS, and the connection fails if the server does not
                ' support it.
                _FtpProfile.Encryption = FtpEncryptionMode.Explicit
            Else
                _FtpProfile.Encryption = FtpEncryptionMode.None
            End If

            ' TLS 1.0, 1.1 and 1.2 are all offered, so the server may choose any of them when
            ' encryption is on.
            _FtpProfile.Protocols = System.Security.Authentication.SslProtocols.Tls12 Or System.Security.Authentication.SslProtocols.Tls11 Or System.Security.Authentication.SslProtocols.Tls

        End Sub

        ''' <summary>
        ''' Shadows the base property with the typed settings class and stores the value in the
        ''' base.
        ''' </summary>
        Public Shadows Property Settings As MyriadDatabaseCore6.OCP.Outputs.FileFtpOutputSettings
            Get
                Return MyBase.Settings
            End Get
            Set(value As MyriadDatabaseCore6.OCP.Outputs.FileFtpOutputSettings)
                MyBase.Settings = value
                NotifyPropertyChanged("Settings")
                NotifyPropertyChanged("DestinationText")
                ' Setting new settings marks the output as never updated.
                LastUpdateUtc = DateTime.MinValue
            End Set
        End Property

        ''' <summary>
        ''' Runs the base finish first, then removes this output's local temp files.
        ''' </summary>
        Public Overrides Sub FinishOutput()
            MyBase.FinishOutput()
            ClearTempFiles()
        End Sub
        ''' <summary>
        ''' Attached as the client's LegacyLogger only when the debug mode is FTP; each line carries
        ''' the station name and host.
        ''' </summary>
        Private Sub FtpLogEvent(level As FtpTraceLevel, msg As String)
            ___BRDebug.Append2(___BRDebug.DebugMode, $"FTP: Station:{Station?.StationInfo?.StationName} Host: {_ftpClient?.Host} {level.ToString()}: {msg}")
        End Sub
        ''' <summary>
        ''' Walks backwards so RemoveAt does not shift entries that have not been visited yet; if a
        ''' delete throws, the remaining paths stay listed for the next call.
        ''' </summary>
        Private Sub ClearTempFiles()
            For i As Integer = _TempFiles.Count - 1 To 0 Step -1
                IO.File.Delete(_TempFiles(i))
                _TempFiles.RemoveAt(i)
            Next
        End Sub

        ''' <summary>
        ''' Pairs a source path with a destination path.
        ''' </summary>
        Private Structure FileOutput
            Dim SourceFile As String
            Dim DestFile As String
        End Structure

        ''' <summary>
        ''' Reads the FTP options with their defaults (port 21, passive on, publishing off, plain
        ''' FTP), then the per-file entries.
        ''' </summary>
        Public Overrides Sub LoadFromXElement(el As XElement)
            MyBase.LoadFromXElement(el)

            Settings.FtpServer = ReadSettingFromXml(el, "ftpServer", "")
            Settings.FtpPort = ReadSettingFromXml(el, "ftpPort", 21)
            Settings.CopyAdditionalFiles = ReadSettingFromXml(el, "copyFiles", True)
            Settings.OverwriteFiles = ReadSettingFromXml(el, "overwriteFiles", False)
            Settings.ProxyPort = ReadSettingFromXml(el, "proxyPort", 21)
            Settings.ProxyServer = ReadSettingFromXml(el, "proxyServer", "")
            Settings.PublishToFtp = ReadSettingFromXml(el, "publishToFtp", False)
            Settings.UsePassiveMode = ReadSettingFromXml(el, "usePassiveMode", True)
            Settings.UseProxyServer = ReadSettingFromXml(el, "useProxyServer", False)
            Settings.FtpProtocol = ReadSettingFromXml(el, "ftpProtocol", MyriadDatabaseCore6.OCP.Outputs.FileFtpOutputSettings.FtpProtocolEnum.Ftp)
            ' Expects a "files" child element; each child becomes one FileFtpFileSettings and is
            ' appended to any entries already in Settings.Files.
            Dim files As XElement = el.Element("files")
            For Each f In files.Elements
                Dim ff As New MyriadDatabaseCore6.OCP.Outputs.FileFtpFileSettings
                ff.LoadFromXElement(f)
                Settings.Files.Add(ff)
            Next
        End Sub

        ''' <summary>
        ''' Writes the same element names that LoadFromXElement reads, with the file entries nested
        ''' under "files".
        ''' </summary>
        Public Overrides Function ToXElement() As XElement
            Dim el As XElement = MyBase.ToXElement()

            With Settings
                el.Add(XmlFn.ToXElement(.FtpServer, "ftpServer"))
                el.Add(XmlFn.ToXElement(.FtpPort, "ftpPort"))
                el.Add(XmlFn.ToXElement(.CopyAdditionalFiles, "copyFiles"))
                el.Add(XmlFn.ToXElement(.OverwriteFiles, "overwriteFiles"))
                el.Add(XmlFn.ToXElement(.ProxyPort, "proxyPort"))
                el.Add(XmlFn.ToXElement(.ProxyServer, "proxyServer"))
                el.Add(XmlFn.ToXElement(.PublishToFtp, "publishToFtp"))
                el.Add(XmlFn.ToXElement(.UsePassiveMode, "usePassiveMode"))
                el.Add(XmlFn.ToXElement(Settings.UseProxyServer, "useProxyServer"))
                el.Add(XmlFn.ToXElement(Settings.FtpProtocol, "ftpProtocol"))
                el.Add(New XElement("files", Settings.Files.Select(Function(f) f.ToXElement())))

            End With

            Return el
        End Function

        ''' <summary>
        ''' Accepts a server certificate only when the TLS check reports no policy errors.
        ''' </summary>
        Private Sub _ftpClient_ValidateCertificate(control As AsyncFtpClient, e As FtpSslValidationEventArgs) Handles _ftpClient.ValidateCertificate
            e.Accept = (e.PolicyErrors = System.Net.Security.SslPolicyErrors.None)

        End Sub

        ''' <summary>
        ''' Does nothing when no files are configured or the output is not started. Each file is
        ''' rendered to a temp file, then its referenced files and the file itself are sent to the
        ''' destination. FTP paths are worked in the server's current directory, which is why the
        ''' working directory is changed before each file's transfers.
        ''' </summary>
        Protected Overrides Async Function DoUpdateOutputWorkAsync(updateMode As MyriadDatabaseCore6.OCP.ForceUpdateModeEnum, ct As CancellationToken) As Task
            If Not Settings.Files.Any OrElse Not IsStarted Then Return
            Try
                ' Last remote directory made current; it lets the directory check and the CWD be
                ' skipped when consecutive files share a folder.
                Dim lastFtpDir As String = Nothing
                'Prepare and Connect
                If Settings.PublishToFtp Then
                    ' Any previous client is dropped first, so every update starts on a new
                    ' connection.
                    Await DisconnectFromFtpAsync()
                    Await ConnectToFtpAsync(ct)
                End If

                For Each s In Settings.Files
                    Dim srcFi As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(s.SourceFile)
                    ' A missing or zero-length source is logged as a warning and skipped; the
                    ' other files are still processed.
                    If Not srcFi.Exists OrElse srcFi.Length = 0 Then
                        ' The output is named by its FTP server when one is set, otherwise by the
                        ' first file's destination.
                        ___BRDebug.Append($"File/Ftp Output ({IIf(Settings.FtpServer > "", Settings.FtpServer, Settings.Files(0).DestinationFile)}): Source File '{srcFi.FullName}' not found or empty", DebugMode.Warning, DebugIndent.None)
                        Continue For

                    End If
                    Dim sourceText As String = IO.File.ReadAllText(srcFi.FullName)
                    ' The template is treated as XML when "<?xml version=" is found near the
                    ' start, in the range 0 to 1024 passed to IsInRange; IndexOf returns -1 when
                    ' it is absent.
                    Dim xml As Boolean = ModGeneral.IsInRange(sourceText.IndexOf("<?xml version="), 0, 1024)

                    Dim s1 As String = OCPFN.UnescapeOcpTags(sourceText)
                    'Concatenate OCP Tags in File
                    Dim appendedItems As New List(Of String)

                    ' Fills the OCP tags from the station's items using the file's own
                    ' SimpleTextFormat, XML-escaping values for XML templates; appendedItems
                    ' collects paths of files the template refers to, for copying below.
                    Dim ts As String = OcpTagDecoder.OcpProcessString(s1, Station, s.SimpleTextFormat, appendedItems,
                            If(xml, GaldeLio.MyriadCore6.Ocp.OcpStringEncodingEnum.Xml, GaldeLio.MyriadCore6.Ocp.OcpStringEncodingEnum.None))
                    ' Appending "" turns a missing AppendText into an empty string before
                    ' URL-decoding, e.g. "%0D%0A" becomes a line break.
                    ts = ts & System.Net.WebUtility.UrlDecode(Settings.AppendText & "")
                    ' The temp name ends in the source extension plus ".tmp", e.g. ".txt.tmp".
                    Dim tf As New IO.FileInfo(GetTempFilename(srcFi.Extension & TMP_EXT))
                    ' UTF-8 stays in force for any TextEncoding value that no case below matches;
                    ' Utf16 maps to Encoding.Unicode, which is little-endian UTF-16.
                    Dim enc As Text.Encoding = Text.Encoding.UTF8
                    Select Case Settings.TextEncoding
                        Case MyriadDatabaseCore6.OCP.Outputs.FileFtpOutputSettings.TextEncodingEnum.Ascii
                            enc = Text.Encoding.ASCII
                        Case MyriadDatabaseCore6.OCP.Outputs.FileFtpOutputSettings.TextEncodingEnum.Utf7
                            enc = Text.Encoding.UTF7
                        Case MyriadDatabaseCore6.OCP.Outputs.FileFtpOutputSettings.TextEncodingEnum.Utf8
                            enc = Text.Encoding.UTF8
                        Case MyriadDatabaseCore6.OCP.Outputs.FileFtpOutputSettings.TextEncodingEnum.Utf16
                            enc = Text.Encoding.Unicode
                        Case MyriadDatabaseCore6.OCP.Outputs.FileFtpOutputSettings.TextEncodingEnum.Utf32
                            enc = Text.Encoding.UTF32

                    End Select

                    ' A failed temp write is logged to the station log and only that file is
                    ' skipped.
                    Try
                        IO.File.WriteAllText(tf.FullName, ts, enc)
                        _TempFiles.Add(tf.FullName)
                    Catch ex As Exception
                        Station.Logging.Add(MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Internal_System, "File/FTP", $"{IO.Path.GetFileName(s.DestinationFile)}: Failed to write temp output file: {ex.Message}")
                        Continue For
                    End Try

                    ct.ThrowIfCancellationRequested()

                    If Settings.PublishToFtp Then
                        'Change directory if needed
                        Dim destDir As String = IO.Path.GetDirectoryName(s.DestinationFile).Replace("\"c, "/"c)
                        If destDir > "" Then
                            'Confirm directory exists or Create if not
                            If Not String.Equals(lastFtpDir, destDir) Then
                                ' A failing directory check or create is tried once more: the
                                ' first failure waits 2 s and sets errCount to 2, and a second
                                ' failure is rethrown.
                                Dim errCount As Integer = 1 'retry for bad dir (cache)
                                Do
                                    Try
                                        If Not Await _ftpClient.DirectoryExists(destDir) Then
                                            Await _ftpClient.CreateDirectory(destDir)
                                        End If
                                        Exit Do
                                    Catch ex As Exception
                                        If errCount <> 1 Then
                                            Throw
                                        End If
                                    End Try
                                    Await Task.Delay(2000)
                                    errCount += 1
                                Loop While errCount <= 2

                            End If
                        Else
                            ' A destination with no folder part is written to the server root.
                            destDir = "/"
                        End If
                        If Not String.Equals(lastFtpDir, destDir) Then
                            lastFtpDir = destDir
                            ' Every later FTP call passes only a file name, so this CWD decides
                            ' where the files land.
                            Await _ftpClient.SetWorkingDirectory(destDir, ct)
                            System.Console.WriteLine("FtpClient CurrentDirectory: " & Await _ftpClient.GetWorkingDirectory())
                        End If

                    End If
                    ' Extra files go to the same folder as the main destination, under their own
                    ' file names.
                    If Settings.CopyAdditionalFiles Then
                        For Each f In appendedItems
                            Dim destFileName As String = IO.Path.Combine(IO.Path.GetDirectoryName(s.DestinationFile), IO.Path.GetFileName(f))
                            ' The up-to-date check runs first, so with OverwriteFiles on it is
                            ' still made but its result no longer matters.
                            If Not Await DestinationFileIsUpToDateAsync(f, destFileName) OrElse Settings.OverwriteFiles Then
                                Await TransferFileAsync(f, destFileName, ct)
                            End If
                        Next

                    End If

                    ' The main file is sent after the extra files, so they are already in place
                    ' when the new file appears.
                    Await TransferFileAsync(tf.FullName, s.DestinationFile, ct)

                    ct.ThrowIfCancellationRequested()
                Next

            Catch ex As Exception
                Throw
            Finally
                ' The connection is dropped after each update, whether it succeeded or threw.
                _UpdateInProgressSemaphore.Release()
                If Settings.PublishToFtp Then
                    DisconnectFromFtpAsync()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Staged swap: upload to "name.tmp", rename the current file to "name.old", rename the
        ''' staged file to "name", then delete "name.old". Readers of "name" never see a
        ''' half-written upload, and a cancel after the upload leaves the previous file in place.
        ''' </summary>
        Private Async Function TransferFileAsync(source As String, dest As String, ct As CancellationToken) As Task
            'Send the file
            Dim utf8Dest As String = dest & TMP_EXT
            ' A leftover staging copy from an interrupted run is removed before uploading again.
            If Await DestinationFileExistsAsync(utf8Dest) Then
                Await DeleteDestinationFileAsync(utf8Dest)
            End If
            ct.ThrowIfCancellationRequested()

            Await UploadToDestinationAsync(source, utf8Dest)
            ct.ThrowIfCancellationRequested()
            'NOTE To handle interruptions with existing files, we need to rename the existing one
            'in case things change w/ FTP on the Client
            Await RenameDestinationFileAsync(dest, dest & OLD_EXT)
            Await RenameDestinationFileAsync(utf8Dest, dest)
            ct.ThrowIfCancellationRequested()
            Await DeleteDestinationFileAsync(dest & OLD_EXT)
        End Function

        ''' <summary>
        ''' An empty source path counts as not up to date. On FTP the file is matched against the
        ''' remote name in the current directory by size, modified date and checksum; locally the
        ''' destination must exist and have exactly the same UTC write time as the source.
        ''' </summary>
        Private Async Function DestinationFileIsUpToDateAsync(sourceFile As String, destFile As String) As Task(Of Boolean)
            If String.IsNullOrWhiteSpace(sourceFile) Then Return False
            Dim srcLastWrite As Date = New IO.FileInfo(sourceFile).LastWriteTimeUtc

            If Settings.PublishToFtp Then
                Dim result As FtpCompareResult =
                    Await _ftpClient.CompareFile(sourceFile, IO.Path.GetFileName(destFile), FtpCompareOption.Size Or FtpCompareOption.DateModified Or FtpCompareOption.Checksum)
                Return result = FtpCompareResult.Equal
            Else
                Dim fi As New IO.FileInfo(destFile)
                Return fi.Exists AndAlso fi.LastWriteTimeUtc = srcLastWrite
            End If

        End Function

        ''' <summary>
        ''' Waits up to 10 s for the connect event and returns without connecting if it is not
        ''' signaled by then. A client is created if none exists, through the HTTP 1.1 proxy when
        ''' enabled, and is connected with 30 s timeouts for both the control and data connections.
        ''' </summary>
        Private Async Function ConnectToFtpAsync(ct As CancellationToken) As Task
            If _ConnectEvent.Wait(10000) Then
                If _ftpClient Is Nothing Then
                    If Settings.UseProxyServer Then
                        Dim prx As New FtpProxyProfile With {.FtpHost = Settings.ProxyServer}
                        ' A negative proxy port leaves the proxy profile's default port in place.
                        If Settings.ProxyPort >= 0 Then
                            prx.FtpPort = Settings.ProxyPort
                        End If
                        _ftpClient = New Proxy.AsyncProxy.AsyncFtpClientHttp11Proxy(prx)
                    Else
                        _ftpClient = New AsyncFtpClient()
                    End If
                End If
                If Not _ftpClient.IsConnected Then
                    _ftpClient.Port = Settings.FtpPort
                    _ftpClient.Config.ConnectTimeout = 30000
                    _ftpClient.Config.ReadTimeout = 30000
                    _ftpClient.Config.DataConnectionConnectTimeout = 30000
                    _ftpClient.Config.DataConnectionReadTimeout = 30000
                    Station.Logging.Add(MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Internal_System, "File/FTP", String.Format(MyriadDatabaseCore6.My.Resources.OCPResources.FTPConnectingToValueEllipsisText, _FtpProfile.Host))
                    Await _ftpClient.Connect(_FtpProfile, ct)
                    Station.Logging.Add(MyriadMediaEngineCore6.AppLogItemStruct.SourceTypeEnum.Internal_System, "File/FTP", String.Format(MyriadDatabaseCore6.My.Resources.OCPResources.FTPConnectedToValueText, _FtpProfile.Host))
                    If ___BRDebug.DebugMode = DebugMode.FTP Then
                        _ftpClient.LegacyLogger = AddressOf FtpLogEvent
                    End If
                    _ConnectEvent.Set()
                End If
            End If

        End Function

        ''' <summary>
        ''' The field is cleared before disconnecting, so the next connect builds a new client even
        ''' if Disconnect throws; errors on disconnect are ignored.
        ''' </summary>
        Private Async Function DisconnectFromFtpAsync() As Task
            If _ftpClient IsNot Nothing Then
                Dim ftp As AsyncFtpClient = _ftpClient
                _ftpClient = Nothing
                Try
                    Await ftp.Disconnect()
                Catch ex As Exception
                    'NOTHING HERE

                End Try
            End If

        End Function

        ''' <summary>
        ''' On FTP only the file name is checked, relative to the working directory set during the
        ''' update.
        ''' </summary>
        Private Async Function DestinationFileExistsAsync(filename As String) As Task(Of Boolean)
            If Settings.PublishToFtp Then
                Return Await _ftpClient.FileExists(IO.Path.GetFileName(filename))
            Else
                Return New IO.FileInfo(filename).Exists

            End If

        End Function

        ''' <summary>
        ''' Returns False at once for an empty path. An FTP upload overwrites any remote file and
        ''' throws OCPException with the server's last reply when FluentFTP reports Failed. A local
        ''' copy creates the destination folder when needed and overwrites.
        ''' </summary>
        Private Async Function UploadToDestinationAsync(src As String, dest As String) As Task(Of Boolean)
            If String.IsNullOrWhiteSpace(src) Or String.IsNullOrWhiteSpace(dest) Then Return False
            Dim bSuccess As Boolean
            If Settings.PublishToFtp Then
                Using srcStream As New IO.FileStream(src, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Dim status As FtpStatus = Await _ftpClient.UploadStream(srcStream, IO.Path.GetFileName(dest), FtpRemoteExists.Overwrite)
                    If status = FtpStatus.Failed Then
                        Throw New OCPException(MyriadDatabaseCore6.My.Resources.OCPResources.FTPUploadErrorText, "", _ftpClient.LastReply.Message,
                                               CInt(_ftpClient.LastReply.Code))
                    End If

                End Using

            Else
                Dim path As String = IO.Path.GetDirectoryName(dest)
                If Not IO.Directory.Exists(path) Then IO.Directory.CreateDirectory(path)
                IO.File.Copy(src, dest, True)
            End If
            Await Task.CompletedTask
            Return bSuccess
        End Function

        ''' <summary>
        ''' Empty paths are treated as nothing to rename. On FTP the result is MoveFile's outcome,
        ''' and False when the source is absent. Locally a missing source returns True, since it may
        ''' already have been renamed.
        ''' </summary>
        Private Async Function RenameDestinationFileAsync(src As String, dest As String) As Task(Of Boolean)
            If String.IsNullOrWhiteSpace(src) Or String.IsNullOrWhiteSpace(dest) Then Return True
            Dim errFlag As Boolean
            If Settings.PublishToFtp Then
                Dim fn As String = IO.Path.GetFileName(src)
                If Await _ftpClient.FileExists(fn) Then
                    'Delete existing destination file else Move will fail
                    errFlag = Await _ftpClient.MoveFile(fn, IO.Path.GetFileName(dest), FtpRemoteExists.Overwrite)
                End If
            Else
                If IO.File.Exists(src) Then
                    ' RenameFile takes only a new name, so the file stays in its folder. A file
                    ' already there, such as a .old left by an interrupted run, is replaced, as
                    ' the FTP move overwrites it.
                    IO.File.Delete(dest)
                    My.Computer.FileSystem.RenameFile(src, IO.Path.GetFileName(dest))
                    Return True
                Else
                    'Originating filename not found - assume it has been renamed
                    Return True
                End If

            End If
            Return errFlag
        End Function

        ''' <summary>
        ''' On FTP the file is deleted only if it exists in the working directory. Local delete
        ''' errors are swallowed, so a locked file is simply left in place.
        ''' </summary>
        Private Async Function DeleteDestinationFileAsync(filename As String) As Task(Of Boolean)
            Dim bSuccess As Boolean
            If Settings.PublishToFtp Then
                Dim fn As String = IO.Path.GetFileName(filename)
                If Await _ftpClient.FileExists(fn) Then
                    Await _ftpClient.DeleteFile(fn)
                End If
            Else
                Try
                    IO.File.Delete(filename)
                Catch ex As Exception

                End Try
            End If
            Return bSuccess
        End Function
    End Class


End Namespace
