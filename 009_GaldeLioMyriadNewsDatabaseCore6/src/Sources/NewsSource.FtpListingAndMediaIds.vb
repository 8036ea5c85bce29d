Imports System.ComponentModel
Imports System.IO
Imports FluentFTP
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace Sources
Partial Public Class NewsSource
    Implements INotifyPropertyChanged, IDisposable, IProgress(Of FtpProgress)

#Region "Methods"
    Private Async Function EnumFtpAudioFiles(directory As FtpListItem, files As List(Of FtpListItem)) As Task
        'Allows to enum ftp files based on specified directory
        'Will recurse there if allowed (by config file)
        'Each file name is assessed against prefix and suffix
        'All matching files are added to the files list
        Dim folderName As String = directory?.FullName
        ' The top-level call passes Nothing, so the listing starts at the configured sub path.
        If folderName Is Nothing Then
            folderName = Configuration.AudioConfiguration.SubPath
        End If
        Dim fullAudioPath As String = directory?.FullName
        If fullAudioPath Is Nothing Then
            fullAudioPath = Configuration.FullAudioPath
        End If

        ___BRDebug.EnterMethod(DebugMode.Debug, $"Path = {folderName}")

        Try

            If CheckForNewStoriesCts.Token.IsCancellationRequested Then
                ' files is shared across the recursion, so this empties everything collected so
                ' far, not only this folder's matches.
                files.Clear()
                Exit Try
            End If

            Progress.MultiLineCaption = My.Resources.NewsResources.ScanningForAudioEllipsisText
            Dim ftpFiles = Await _FtpClient.GetListing(folderName)
            Dim ftpFilesCount As Integer = ftpFiles.Where(Function(l) l.Type = FtpObjectType.File).Count
            Dim ftpFilesReviewCount As Integer = 0

            'Loop through the files
            For Each ftpFile As FtpListItem In ftpFiles.Where(Function(l) l.Type = FtpObjectType.File)
                ftpFilesReviewCount += 1
                'Update the progress: scanning for ftp file xxx
                Progress.MultiLineCaption = String.Format(My.Resources.NewsResources.ScanningForAudioValueEllipsisText, ftpFile.Name)
                ' ftpFilesCount is at least 1 inside this loop, so the division cannot be by zero.
                Progress.CurrentActionProgress = CDbl(ftpFilesReviewCount) / CDbl(ftpFilesCount) * 100.0

                'Check if cancelled/timeout
                If CheckForNewStoriesCts.IsCancellationRequested Then
                    Exit Try
                End If

                'Is modular filename
                Dim FilenameWithoutExtension As String = Path.GetFileNameWithoutExtension(ftpFile.Name)
                ' A blank prefix or suffix matches any name; both are checked case-insensitively
                ' against the name without its extension, so prefix "NEWS" matches
                ' "news_0800.mp3".
                If (String.IsNullOrWhiteSpace(Configuration.AudioConfiguration.ModAudioFilename.Prefix)) OrElse FilenameWithoutExtension.StartsWith(Configuration.AudioConfiguration.ModAudioFilename.Prefix, StringComparison.InvariantCultureIgnoreCase) Then
                    If (String.IsNullOrWhiteSpace(Configuration.AudioConfiguration.ModAudioFilename.Suffix)) OrElse FilenameWithoutExtension.EndsWith(Configuration.AudioConfiguration.ModAudioFilename.Suffix, StringComparison.InvariantCultureIgnoreCase) Then
                        files.Add(ftpFile)
                    End If
                End If
            Next

            'Scan the subdirectories
            For Each ftpDir As FtpListItem In ftpFiles.Where(Function(l) l.Type = FtpObjectType.Directory)
                ' Subfolders are scanned one after another, and only those the configuration
                ' allows.
                If Configuration.AudioConfiguration.CanScanFolder(ftpDir.Name) Then
                    'Recurse
                    Await EnumFtpAudioFiles(ftpDir, files)
                End If
            Next

        Catch ex As Exception
            ' Errors are logged, not rethrown; files keeps whatever was added before the failure.
            ___BRDebug.AppendException(ex)
        End Try

        ___BRDebug.ExitMethod(DebugMode.Debug)
    End Function

    Private Async Function AutoEraseMediaAsync(fromMediaId As Integer, count As Integer) As Task
        'Expected auto erase; starts with the fromMediaId and works towards the end of the range, then wraps round to its start
        ___BRDebug.EnterMethod(DebugMode.Debug)

        'Get capture range settings
        Dim startMediaId As Integer = MediaRangeStartId
        Dim endMediaId As Integer = MediaRangeEndId

        'Expected start point
        If fromMediaId <= 0 Then
            ' A value of zero or below means start erasing at the beginning of the range.
            fromMediaId = startMediaId
        End If

        'Get media until we reach the end of the range, starting with the fromMediaId
        Dim processCount As Integer = 0
        Dim mediaId As Integer = fromMediaId
        ' Only existing items count towards count; empty ids are skipped without counting, and
        ' items with zero length are counted but not deleted.
        Do Until mediaId > endMediaId Or processCount >= count
            Dim media = NewsDatabase.MyriadDatabase.Media.ReadItem(mediaId, True)
            If media IsNot Nothing Then
                If media.TotalLength > TimeSpan.Zero Then
                    Await NewsDatabase.MyriadDatabase.Media.DeleteItemAsync(mediaId, Nothing, True)
                End If
                processCount += 1
            End If
            mediaId += 1
        Loop

        ' Skip the wrap-round pass once enough items have been processed.
        If processCount >= count Then
            ___BRDebug.ExitMethod(DebugMode.Debug)
            'Ok, finished
            Exit Function
        End If

        'Now wrap round from the start of the range
        mediaId = startMediaId
        Do Until mediaId >= fromMediaId - 1 Or processCount >= count
            Dim media = NewsDatabase.MyriadDatabase.Media.ReadItem(mediaId, True)
            If media IsNot Nothing Then
                If media.TotalLength > TimeSpan.Zero Then
                    Await NewsDatabase.MyriadDatabase.Media.DeleteItemAsync(mediaId, Nothing, True)
                End If
                processCount += 1
            End If
            mediaId += 1
        Loop

        ___BRDebug.ExitMethod(DebugMode.Debug)
    End Function

    Private Async Function UpdateLastRecordedMediaIdAsync(mediaId As Integer) As Task
        ___BRDebug.EnterMethod(DebugMode.Debug)

        ' GetNextRecordMediaIdAsync reads this field to decide where the next search starts.
        _LastRecordedMediaId = mediaId

        LastSuccessfulImportDateUtc = Now.ToUniversalTime
        'Fix for mesg:ID24810_DateTime
        LastSuccessfulImportMediaId = mediaId

        'Last captured
        Await NewsDatabase.SetLastCapturedAudioAsync(mediaId, Date.UtcNow)

        'Update the configuration file
        Configuration.LastCapturedMediaId = mediaId
        ' Saved to the configuration file so the buffer position survives a restart.
        Configuration.Save(ConfigurationFile)

        ___BRDebug.ExitMethod(DebugMode.Debug)
    End Function

    Private Async Function GetNextRecordMediaIdAsync() As Task(Of Integer)
        'gets the next available free record media ID. This is circular buffer function.

        ___BRDebug.EnterMethod(DebugMode.Debug)
        Dim nextMediaId As Integer
        Dim startMediaId As Integer = MediaRangeStartId
        Dim endMediaId As Integer = MediaRangeEndId
        Dim lastMediaId = _LastRecordedMediaId

        'Override incase the lastmediaid is 0 (which it shouldn't be)
        If lastMediaId < startMediaId Then
            ' The first search then starts at the range start, e.g. with range 1000-1999 and a
            ' last id of 0 it searches from 1000.
            lastMediaId = startMediaId - 1
        End If

        'Scan for the next one in line
        nextMediaId = NewsDatabase.MyriadDatabase.Media.ReadFirstAvailableId(lastMediaId + 1, True)
        'Check its in range
        If nextMediaId > endMediaId Then
            ' 0 stands for "no free id in range" in the rest of this method.
            nextMediaId = 0
        End If

        If nextMediaId = 0 Then
            'Search from the start
            nextMediaId = NewsDatabase.MyriadDatabase.Media.ReadFirstAvailableId(startMediaId, True)
        End If

        'Check its in range
        If nextMediaId > endMediaId Then
            nextMediaId = 0
        End If

        If nextMediaId = 0 Then
            'Auto erase rear of mediaId until there's space
            For deletedId = lastMediaId + 1 To endMediaId
                Dim result = Await NewsDatabase.MyriadDatabase.Media.DeleteItemAsync(deletedId, Nothing, New MyriadDatabaseCore6.Media.DeleteItemParams(MyriadMedia.WriteMediaItemFlags.SuppressAudit))
                If result.Result Then
                    nextMediaId = deletedId
                    Exit For
                End If
            Next
        End If

        'Still failed? Erase from start to last MediaId
        If nextMediaId = 0 Then
            ' The id just recorded (lastMediaId) is never erased here, so the latest capture
            ' always survives; the first slot whose delete succeeds is reused.
            For deletedId = startMediaId To lastMediaId - 1
                Dim result = Await NewsDatabase.MyriadDatabase.Media.DeleteItemAsync(deletedId, Nothing, New MyriadDatabaseCore6.Media.DeleteItemParams(MyriadMedia.WriteMediaItemFlags.SuppressAudit))
                If result.Result Then
                    nextMediaId = deletedId
                    Exit For
                End If
            Next
        End If

        ___BRDebug.ExitMethod(DebugMode.Debug)
        ' Returns 0 when no slot in the range could be found or freed.
        Return nextMediaId

    End Function
#End Region

End Class
End Namespace
