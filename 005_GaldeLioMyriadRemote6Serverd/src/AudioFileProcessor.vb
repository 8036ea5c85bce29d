' Runs queued audio files through an external command-line processing tool, with no more than a
' configured number running at a time. AddFile only enqueues a path. NextFiles takes enough items
' off the queue to fill the free slots and starts RunVoiceLinkProcessing for each one on a
' thread-pool task. The shared _runningCount goes up before each task starts and comes down in
' that task's Finally block, so the slot is freed whatever the outcome. A finished run does not
' start another, so queued files wait until NextFiles is called again.
Imports System.Collections.Concurrent
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6

Public Class AudioFileProcessor
    ''' <summary>
    ''' Changed only through Interlocked, because NextFiles and the finishing tasks update it from
    ''' different threads.
    ''' </summary>
    Private Shared _runningCount As Long          'The total number of items currently being processed

    ''' <summary>
    ''' Thread-safe FIFO queue, so AddFile can enqueue while NextFiles is dequeuing.
    ''' </summary>
    Private Shared AudioFilesToProcess As New ConcurrentQueue(Of ProcessAudioFile)

    Public Shared Sub AddFile(source As String)
        AudioFilesToProcess.Enqueue(New ProcessAudioFile With {.MediaFilePath = source})
    End Sub

    Public Shared Sub NextFiles()
        If AudioFilesToProcess.Count = 0 Then Exit Sub    'Nothing to do
        'Need to start processing - enough to get to the maximum number of processes:
        Dim max As Long = My.Application.RemoteEditServerSettings.VoiceLinkProcessingConcurrency
        ' Fills only the free slots. With a concurrency of 4 and 1 running, the loop runs 3 times.
        ' If the running count already equals or exceeds the maximum, the range is empty and
        ' nothing starts. If the queue empties partway, the remaining iterations do nothing.
        For cnt = 1 To max - Interlocked.Read(_runningCount)
            Dim item As ProcessAudioFile = Nothing
            If AudioFilesToProcess.TryDequeue(item) Then
                ' Counted before the task is queued, so a following NextFiles call sees the slot
                ' as taken even if the task has not begun yet.
                Interlocked.Increment(_runningCount)
                Task.Run(Sub() RunVoiceLinkProcessing(item, My.Application.RemoteEditServerSettings))
            End If
        Next
    End Sub


    Private Class ProcessAudioFile
        Public Property MediaFilePath As String     'Actually contains the full path to the file to process
    End Class

    Private Shared Sub RunVoiceLinkProcessing(ByRef item As ProcessAudioFile, ByVal settings As RESSettings)
        EnterMethod2(DebugMode.Standard, "", "RunVoiceLinkProcessing", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\RemoteEditing\AudioFileProcessor.vb", 51)

        Dim success As Boolean

        Dim fileName = IO.Path.GetFileName(item.MediaFilePath)
        ' Missing settings fall back to empty strings, so the IndexOf and Replace calls below
        ' cannot fail on Nothing.
        Dim exeFile As String = If(settings.VoiceLinkProcessingFile, ""), arguments As String = If(settings.VoiceLinkProcessingArgs, "")
        ' The setting is in minutes: 5 becomes 300000 milliseconds, which is later cast to Integer
        ' for WaitForExit.
        Dim timeout As Double = TimeSpan.FromMinutes(settings.VoiceLinkProcessingTimeout).TotalMilliseconds
        Dim successExitCode As Integer = settings.VoiceLinkProcessingSuccessExitCode
        ' The tool writes to a fresh temp file with the source's extension, so the original is
        ' overwritten only after a checked run.
        Dim procFile As String = GetTempFilename(IO.Path.GetTempPath(), IO.Path.GetExtension(item.MediaFilePath))

        ' %1 becomes the input media path and %2 the temp output path the tool must write, e.g.
        ' "-i %1 -o %2" turns into "-i (media path) -o (temp path)".
        If arguments.IndexOf("%1") >= 0 Then arguments = arguments.Replace("%1", item.MediaFilePath)
        If arguments.IndexOf("%2") >= 0 Then arguments = arguments.Replace("%2", procFile)

        Dim properties As New Dictionary(Of String, String)
        Dim metrics As New Dictionary(Of String, Double)

        Dim sw As Stopwatch = Stopwatch.StartNew()
        properties("processingExe") = IO.Path.GetFileName(exeFile)
        metrics("audioFileSize") = GetFileLength(item.MediaFilePath)
        Try
            Using p As New Process()
                p.StartInfo.FileName = exeFile
                p.StartInfo.Arguments = arguments
                p.StartInfo.RedirectStandardError = True
                p.StartInfo.UseShellExecute = False
                p.StartInfo.CreateNoWindow = True
                p.Start()
                'We have to read the StandardError Stream otherwise the Process will hang when it tries to write to it
                'It is read on its own task, so the wait below still times out while the tool runs.
                Dim buf = p.StandardError.ReadToEndAsync()
                ' On timeout the tool is killed and success stays False, so the temp file is
                ' deleted and the original is left untouched. In that case exitCode and
                ' processingDuration are not recorded.
                If Not p.WaitForExit(CInt(timeout)) Then
                    RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.RemoteEditServer, RemoteResources.VoiceLinkProcessingText, String.Format(RemoteResources.ProcessingDidNotCompleteWithinText, IO.Path.GetFileName(exeFile), fileName, timeout))
                    p.Kill()
                Else
                    sw.Stop()
                    properties("exitCode") = CStr(p.ExitCode)
                    metrics("processingDuration") = sw.ElapsedMilliseconds

                    ' A failing run writes the tool's error output at Standard level; a successful
                    ' run writes it only at Detailed level.
                    Dim debugLevel As DebugMode = If(p.ExitCode = successExitCode, DebugMode.Detailed, DebugMode.Standard)
                    Append2(debugLevel, $"Processing Voice Track {fileName} with {IO.Path.GetFileName(exeFile)}: {buf.Result}")

                    ' Success needs all three checks to pass: the configured exit code, an output
                    ' file that exists, and an output file that is not empty.
                    If p.ExitCode <> successExitCode Then
                        RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.RemoteEditServer, RemoteResources.VoiceLinkProcessingText, String.Format(RemoteResources.ProcessingExitCodeDoesNotIndicateSuccessText, IO.Path.GetFileName(exeFile), fileName, p.ExitCode))
                    Else
                        Dim procFileInfo As New IO.FileInfo(procFile)
                        If Not procFileInfo.Exists Then
                            RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.RemoteEditServer, VoiceResources.VoiceTrackProcessingText, String.Format(RemoteResources.ProcessingItemWithValueOutputFileNotFoundText, fileName, exeFile, p.ExitCode))
                        ElseIf procFileInfo.Length <= 0 Then
                            RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.RemoteEditServer, VoiceResources.VoiceTrackProcessingText, String.Format(RemoteResources.ProcessingItemWithValueOutputFileZeroLengthText, fileName, exeFile, p.ExitCode))
                        Else
                            success = True
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Also covers failures to start the process, such as a missing executable; success
            ' stays False, so no copy is attempted.
            ReportError(String.Format(PlayoutStringResources.ProcessingTheFileValueText, fileName), ex, True, False)
            RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.RemoteEditServer, VoiceResources.VoiceTrackProcessingText, String.Format(RemoteResources.ProcessingAnErrorOccurredText, IO.Path.GetFileName(exeFile), fileName, ex.Message))
        Finally
            ' Overwrites the original media file with the processed output; if the copy throws,
            ' the run counts as failed.
            If success Then
                Try
                    IO.File.Copy(procFile, item.MediaFilePath, True)
                Catch ex As Exception
                    ReportError(String.Format(PlayoutStringResources.CopyingTheProcessedFileToValueErrorText, procFile, item.MediaFilePath), ex, True, False)
                    RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.RemoteEditServer, VoiceResources.VoiceTrackProcessingText, String.Format(RemoteResources.FailedToCopyProcessedFileIntoMediaDirectoryText, procFile, ex.Message))
                    success = False
                End Try
            End If

            'Delete the temporary file containing the input file for processing:
            Try
                ' Runs on every path. Any delete error is swallowed so it cannot skip the counter
                ' decrement below.
                GeneralEx.DFSDelete(procFile)
            Catch ex As Exception

            End Try

            If success Then RemoteEditEngine.Current.SharedLogging.Add(AppLogItemStruct.SourceTypeEnum.RemoteEditServer, VoiceResources.VoiceTrackProcessingText, String.Format(RemoteResources.ProcessedItemWithValueText, fileName, IO.Path.GetFileName(exeFile)))

            ' Frees the slot claimed in NextFiles, also on timeout and error paths.
            Interlocked.Decrement(_runningCount)
            ExitMethod2(DebugMode.Standard, "", "RunVoiceLinkProcessing", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\RemoteEditing\AudioFileProcessor.vb", 169)
        End Try


        ' The metrics event is sent for every run. exitCode and processingDuration appear in it
        ' only when the tool exited within the timeout.
        properties("processingSucceeded") = success.ToString()
        My.Application.AppMetrics.TrackEvent("AudioFileProcessor.RunVoiceLinkProcessing", properties, metrics)

        ExitMethod2(DebugMode.Standard, "", "RunVoiceLinkProcessing", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\RemoteEditing\AudioFileProcessor.vb", 177)
    End Sub

End Class
