' Finds story files for a news source, either in a local folder with its first level of subfolders
' or recursively on an FTP server, and deletes a source file once it has been used.
' GetNewStoriesAsync picks the branch from the source's text configuration type and returns
' NewStoryInfo entries; local stories carry their text, FTP stories carry only a link. The FTP
' branch relies on EnumFtpTextFiles, which fills one shared list as it recurses.
' DeleteSourceItemAsync takes the SourceItem string built during the scan. Progress and captions
' go to the owning source's Progress object throughout.
Imports GaldeLio.Common6
Imports GaldeLio.Multimedia6
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Threading.Tasks
Imports HtmlAgilityPack
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports FluentFTP

Namespace Sources
    ''' <summary>
    ''' Also acts as an FTP progress sink, so it can be passed where FluentFTP reports transfer
    ''' progress.
    ''' </summary>
    Public Class TextSourceFiles : Inherits NewsSourceTextBase : Implements IProgress(Of FtpProgress)

        ''' <summary>
        ''' Paths of temporary files to remove at the start of each scan.
        ''' </summary>
        Private _tempFiles As New List(Of String)
        ''' <summary>
        ''' Taken from the source at the start of each scan and reused later by
        ''' DeleteSourceItemAsync and in the log messages.
        ''' </summary>
        Private _ftpClient As AsyncFtpClient

        ''' <summary>
        ''' Walks the list backwards so that RemoveAt does not shift the entries still to be
        ''' visited.
        ''' </summary>
        Private Sub DeleteTempFiles()
            Using New DebugFunction(BRDebug)
                For n As Integer = _tempFiles.Count - 1 To 0 Step -1
                    If File.Exists(_tempFiles(n)) Then
                        Try
                            File.Delete(_tempFiles(n))
                        Catch ex As Exception
                            ' A failed delete is only logged, and the scan carries on.
                            BRDebug.Append(DebugMode, $"Failed to delete temp file {_tempFiles(n)}: {ex.Message}")
                        End Try
                    End If
                    ' The entry is dropped even when the delete failed, so that file is not tried
                    ' again on a later scan.
                    _tempFiles.RemoveAt(n)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Only stores the source. Later calls read their configuration, progress and FTP client
        ''' from this stored source.
        ''' </summary>
        Public Overrides Async Function InitialiseAsync(source As NewsSource) As Task
            Using New DebugFunction(BRDebug, $"Source: {source.Name}")
                Me.Source = source
                Await Task.CompletedTask
            End Using
        End Function

        Friend Overrides Async Function GetNewStoriesAsync(source As NewsSource, ct As CancellationToken) As Task(Of List(Of NewStoryInfo))
            Using New DebugFunction(BRDebug)
                ' Uses the stored Source for progress, while the configuration that chooses the
                ' branch comes from the source parameter.
                Source.Progress.MultiLineCaption = My.Resources.NewsResources.ScanningForStoriesEllipsisText
                Dim result As New ConcurrentBag(Of NewStoryInfo)

                DeleteTempFiles()

                _ftpClient = Me.Source.FtpClient

                Select Case source.Configuration.TextConfigurationType
                    Case NewsSourceTextBase.TextSourceTypeEnum.Folder
                        ' A missing root folder stops the scan with an IOException instead of
                        ' returning an empty list.
                        If Not Directory.Exists(Me.Source.Configuration.FullTextPath) Then
                            Dim msg = String.Format(GeneralResources.PathNotFoundText, Me.Source.Configuration.FullTextPath)
                            Using New DebugFunction(BRDebug, msg)
                                Throw New System.IO.IOException(msg)
                            End Using
                        End If
                        Dim accessList As New List(Of String)
                        Dim path = source.Configuration.FullTextPath
                        BRDebug.Append(DebugMode, $"Enumerating files in {path}")
                        ' Only the root's direct subfolders are read. Folders rejected by
                        ' CanScanFolder are removed by walking the list backwards, which keeps the
                        ' remaining indices valid.
                        Dim directories = Directory.EnumerateDirectories(path, "*").ToList()
                        For n As Integer = directories.Count - 1 To 0 Step -1
                            Dim dir As New DirectoryInfo(directories(n))
                            If Not source.Configuration.TextConfiguration.CanScanFolder(dir.Name) Then
                                BRDebug.Append(DebugMode, $"Ignoring directory {dir.Name}")
                                directories.RemoveAt(n)
                            End If
                        Next
                        For Each d In directories
                            If ct.IsCancellationRequested Then
                                Using New DebugFunction(BRDebug, "Cancelled")
                                End Using
                                ct.ThrowIfCancellationRequested()
                            End If
                            ' An error in one subfolder is logged and that folder is skipped. The
                            ' root folder's own listing below has no such guard, so its errors
                            ' reach the caller.
                            Try
                                Source.Progress.MultiLineCaption = String.Format(My.Resources.NewsResources.ScanningValueForStoriesEllipsisText, New DirectoryInfo(d).Name)
                                ' The pattern is prefix, then *, then suffix. For example, prefix
                                ' "story" and suffix ".txt" give "story*.txt". The search covers
                                ' only the top level of each subfolder.
                                accessList.AddRange(Directory.EnumerateFiles(d, $"{source.Configuration.TextConfiguration.ModStoryFileFilename.Prefix}*{source.Configuration.TextConfiguration.ModStoryFileFilename.Suffix}"))
                            Catch ex As Exception
                                Source.AddToLog(String.Format(GeneralResources.ErrorScanningDirectoryColonText, d, ex.Message))
                            End Try
                        Next
                        Source.Progress.MultiLineCaption = My.Resources.NewsResources.ScanningForStoriesEllipsisText
                        accessList.AddRange(Directory.EnumerateFiles(path, $"{source.Configuration.TextConfiguration.ModStoryFileFilename.Prefix}*{source.Configuration.TextConfiguration.ModStoryFileFilename.Suffix}"))

                        Dim count = accessList.Count
                        BRDebug.Append(DebugMode, $"Found {accessList.Count} files")
                        Dim totalScanned As Integer = 0
                        ' If cancellation is requested, the loop exits without throwing, so the
                        ' stories read so far are still returned.
                        For Each storyFile In accessList.AsParallel()
                            Interlocked.Increment(totalScanned)
                            If ct.IsCancellationRequested Then Exit For
                            ' Percentage of files handled so far. For example, the 30th of 120
                            ' files gives 30 / 120 * 100 = 25.
                            Me.Source.Progress.CurrentActionProgress = totalScanned / count * 100
                            Source.Progress.MultiLineCaption = My.Resources.NewsResources.ScanningStoriesEllipsisText
                            Dim storyInfo As New FileInfo(storyFile)
                            Dim story As New NewStoryInfo
                            ' The whole file is read into memory. Local stories carry their text,
                            ' while FTP stories carry only a link.
                            story.StoryText = File.ReadAllText(storyFile)
                            story.Type = NewStoryInfo.NewStoryTypeEnum.StoryText
                            story.ExternalReference = IO.Path.GetFileName(storyFile)
                            story.SourceItem = storyFile
                            ' Joins size, UTC write time and full path, giving a value like
                            ' "1200:<time>:<path>". Editing or replacing the file changes the key.
                            story.UniqueReference = $"{storyInfo.Length}:{storyInfo.LastWriteTimeUtc}:{storyFile}"
                            result.Add(story)
                        Next
                    Case NewsSourceTextBase.TextSourceTypeEnum.Ftp
                        ' Checks that the configured sub-path exists on the server and throws if
                        ' it does not.
                        If Not Await _ftpClient.DirectoryExists(Me.Source.Configuration.TextConfiguration.SubPath) Then
                            Dim msg = String.Format(GeneralResources.DirectoryValueNotFoundText, Me.Source.Configuration.FullTextPath)
                            Using New DebugFunction(BRDebug, msg)
                                Throw New System.IO.IOException(msg)
                            End Using
                        End If

                        ' Throws when the source cannot make sure its FTP client is connected.
                        If Not Await Me.Source.EnsureFtpClientAsync() Then
                            Dim msg = $"Couldn't connect to FTP Server {_ftpClient.Host}."
                            Using New DebugFunction(BRDebug, msg)
                                Throw New System.IO.IOException(msg)
                            End Using
                        End If

                        Dim files As New List(Of FtpListItem)
                        Dim fileWildcard = source.Configuration.TextConfiguration.ModStoryFileFilename
                        ' A null wildcard leaves both the prefix and the suffix as Nothing, which
                        ' switches off name filtering below.
                        Dim prefix = fileWildcard?.Prefix
                        Dim suffix = fileWildcard?.Suffix

                        ' Passing Nothing starts the recursion at the configured sub-path. Every
                        ' file found in the tree ends up in the list.
                        Await EnumFtpTextFiles(Nothing, files)
                        BRDebug.Append(DebugMode, String.Format(GeneralResources.FoundValueFilesText, files.Count))
                        Dim totalScanned As Integer = 0
                        Dim filesCount = files.Count
                        For Each f In files.AsParallel()
                            Interlocked.Increment(totalScanned)
                            If ct.IsCancellationRequested Then Exit For

                            Me.Source.Progress.CurrentActionProgress = totalScanned / filesCount * 100
                            Source.Progress.MultiLineCaption = My.Resources.NewsResources.ScanningStoriesEllipsisText
                            Dim ok As Boolean = True
                            ' Both checks ignore case, and a blank prefix or suffix skips its
                            ' check. With prefix "story" and suffix ".txt", "STORY1.TXT" passes
                            ' but "notes.txt" does not.
                            If Not String.IsNullOrWhiteSpace(prefix) Then
                                ok = f.Name.StartsWith(prefix, StringComparison.InvariantCultureIgnoreCase)
                            End If
                            If ok AndAlso Not String.IsNullOrWhiteSpace(suffix) Then
                                ok = f.Name.EndsWith(suffix, StringComparison.InvariantCultureIgnoreCase)
                            End If

                            If ok Then
                                ' Files over 52428800 bytes (50 MiB) are only logged and are left
                                ' out of the result.
                                If f.Size > 52428800L Then
                                    Me.Source.AddToLog(String.Format(My.Resources.NewsResources.StoryFileExceedsMaxSizeErrorText, _ftpClient.Host & f.FullName, ByteFormatter.FormatBytes(52428800L)))
                                Else
                                    If ct.IsCancellationRequested Then Exit For
                                    Dim story As New NewStoryInfo
                                    story.Type = NewStoryInfo.NewStoryTypeEnum.StoryLink
                                    story.ExternalReference = IO.Path.GetFileName(f.FullName)
                                    ' Joins the host name and the remote path.
                                    ' DeleteSourceItemAsync strips the host off again.
                                    story.SourceItem = _ftpClient.Host & f.FullName
                                    ' Same size:time:path shape as the folder branch, using the
                                    ' server's raw modified value.
                                    story.UniqueReference = $"{f.Size}:{f.RawModified}:{f.FullName}"
                                    result.Add(story)
                                End If
                            End If
                        Next
                    Case Else
                        'Not implemented.
                End Select


                ' Clears the progress display once the scan ends, whichever branch ran.
                Me.Source.Progress.CurrentActionProgress = 0
                Me.Source.Progress.MultiLineCaption = ""
                Using New DebugFunction(BRDebug, $"{result.Count} valid story files")
                End Using
                Return result.ToList()
            End Using
        End Function

        ''' <summary>
        ''' Walks the FTP tree depth first and appends files to the list the caller passed in, so
        ''' every level of the recursion fills that one list. Directories rejected by CanScanFolder
        ''' are not entered.
        ''' </summary>
        Private Async Function EnumFtpTextFiles(directory As FtpListItem, files As List(Of FtpListItem)) As Task
            ' The top-level call has directory Nothing and falls back to the configured sub-path.
            ' Each recursive call lists the full name of its subdirectory.
            Dim path As String = If(directory?.FullName, Me.Source.Configuration.TextConfiguration.SubPath)
            Dim fullPath As String = If(directory?.FullName, Me.Source.Configuration.FullTextPath)

            Using New DebugFunction(BRDebug, $"Path = {path}")
                ' Cancellation comes from the source's own token for the new-story check, not from
                ' the token passed to GetNewStoriesAsync.
                Dim ct As CancellationToken = Me.Source.CheckForNewStoriesCts.Token

                Try
                    If ct.IsCancellationRequested Then
                        ' When cancellation is already requested on entry, the shared list is
                        ' cleared. That also drops files gathered by earlier calls in the
                        ' recursion.
                        files.Clear()
                        Exit Try
                    Else
                        Me.Source.Progress.MultiLineCaption = My.Resources.NewsResources.ScanningForStoriesEllipsisText
                        Dim directoryListing = Await _ftpClient.GetListing(path, ct)

                        If ct.IsCancellationRequested Then Exit Try

                        files.AddRange(directoryListing.Where(Function(f) f.Type = FtpObjectType.File))
                        For Each d In directoryListing.Where(Function(f) f.Type = FtpObjectType.Directory)
                            If ct.IsCancellationRequested Then Exit Try
                            If Not Me.Source.Configuration.TextConfiguration.CanScanFolder(d.Name) Then Continue For
                            Await EnumFtpTextFiles(d, files)
                        Next
                    End If
                Catch ex As OperationCanceledException
                    BRDebug.Append(DebugMode, "Operation cancelled")
                Catch ex As Exception
                    Source.AddToLog(String.Format(GeneralResources.ErrorColonText, ex.Message))
                    BRDebug.AppendException(ex)
                End Try
            End Using
        End Function

        ''' <summary>
        ''' The path must be the SourceItem made by GetNewStoriesAsync: a local file path for
        ''' folders, or the host name followed by the remote path for FTP.
        ''' </summary>
        Friend Overrides Async Function DeleteSourceItemAsync(path As String) As Task
            Using New DebugFunction(BRDebug)
                Select Case Me.Source.Configuration.TextConfigurationType
                    Case NewsSourceTextBase.TextSourceTypeEnum.Folder
                        Try
                            ' A failed delete is logged rather than thrown, so the caller
                            ' continues.
                            File.Delete(path)
                        Catch ex As Exception
                            Source.AddToLog(String.Format(My.Resources.NewsResources.FailedToDeleteSourceFileValueErrorText, path, ex.Message))
                        End Try
                    Case NewsSourceTextBase.TextSourceTypeEnum.Ftp
                        ' Removes the host name added in GetNewStoriesAsync. For example, host "h"
                        ' with "h/news/a.txt" leaves "/news/a.txt" for DeleteFile.
                        path = path.Replace(_ftpClient.Host, "")
                        Try
                            Await _ftpClient.DeleteFile(path)
                        Catch ex As Exception
                            Source.AddToLog(String.Format(My.Resources.NewsResources.FailedToDeleteRemoteSourceFileValueErrorText, path, ex.Message))
                        End Try
                End Select
            End Using
        End Function

#Region "Progress"
        ''' <summary>
        ''' Copies the transfer's progress into the source's progress bar and caption, showing the
        ''' remote path and the transfer speed.
        ''' </summary>
        Public Sub Report(value As FtpProgress) Implements System.IProgress(Of FtpProgress).Report
            Source.Progress.CurrentActionProgress = value.Progress
            Source.Progress.MultiLineCaption = String.Format(My.Resources.NewsResources.DownloadingValueSpeedEllipsisText, value.RemotePath, value.TransferSpeedToString())
        End Sub

#End Region

    End Class
End Namespace
