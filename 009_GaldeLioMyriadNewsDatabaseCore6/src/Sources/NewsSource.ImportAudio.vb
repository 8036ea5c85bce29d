' Imports a downloaded audio attachment into the Myriad media library and links it to a story. It
' checks the temp file exists, reserves the next media id, and clears media slots after it. It
' then builds import settings with a forced title, external reference and default category, and
' imports the file. Only a successful import bumps the capture count, stores the id on the
' attachment and persists it as the last recorded id. Any exception is logged instead of
' propagating to the caller.
Imports System.ComponentModel
Imports System.Threading
Imports FluentFTP
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadMediaEngineCore6
Namespace Sources
Partial Public Class NewsSource
    Implements INotifyPropertyChanged, IDisposable, IProgress(Of FtpProgress)

#Region " Import Audio "

    ''' <summary>
    ''' Uses the attachment's local temp copy and writes the resulting media id back onto the
    ''' attachment.
    ''' </summary>
    Private Async Function ImportAudioAsync(audioFile As RemoteAttachment, story As Stories.Story) As Task
        Dim MediaId As Integer
        Try
            ' A missing temp file only leaves a debug entry; nothing reaches the user log.
            If Not New IO.FileInfo(audioFile.LocalTempLocation).Exists Then
                BRDebug.Append2($"Audio temp file {audioFile.LocalTempLocation} not found")
                Exit Function
            End If
            Progress.MultiLineCaption = My.Resources.NewsResources.ProcessingAudioEllipsisText
            Dim RemoteFilename As String = IO.Path.GetFileName(audioFile.RemoteLocation)
            ' For example, a remote location ending in "bulletin.mp3" gives "bulletin", used in
            ' the external reference below.
            Dim InternalReference As String = IO.Path.GetFileNameWithoutExtension(RemoteFilename)
            MediaId = Await GetNextRecordMediaIdAsync()
            ' Erasing starts one past the target id and covers ClearMediaCount items; a
            ' non-positive id skips the erase but is still passed to the import.
            If MediaId > 0 Then
                Await AutoEraseMediaAsync(MediaId + 1, Configuration.ClearMediaCount)
            End If
            Dim ImportParams As New ImportMediaFileParams With {
                .Progress = Progress,
                .Flags = ImportMediaFileParams.ImportFlags.AutoGenerateAudioBins + ImportMediaFileParams.ImportFlags.DisableDuplicateChecking
            }
            If NewsDatabase.MyriadDatabase.DatabaseSettings.Media.ImportAudioAutoTop Then
                ImportParams.Flags = ImportParams.Flags Or ImportMediaFileParams.ImportFlags.AutoTopFiles
            End If
            ImportParams.Settings.ForceGenerateRemotePreviews = Configuration.CreateRemotePreview
            ' With Reference 12 and "bulletin", this gives "NewsCapture|12|bulletin".
            ImportParams.Settings.ForceExternalReference = $"NewsCapture|{Reference.ToInvariantString}|{InternalReference}"
            ImportParams.Settings.ForceItemTitle = story?.Title

            Progress.MultiLineCaption = String.Format(My.Resources.NewsResources.ImportingValueEllipsisText, RemoteFilename)
            ' Only station attribute groups keyed 0 are searched for the default category.
            For Each stationAttributeGroup In NewsDatabase.MyriadDatabase.StationsAttributes.Where(Function(g) g.Key = 0)
                Dim DefaultAudioCategory = stationAttributeGroup.Value.Where(AddressOf BelongsToCategory).FirstOrDefault
                If DefaultAudioCategory IsNot Nothing Then
                    ImportParams.Settings.AddForceAttribute(DefaultAudioCategory)
                    ' Source item attributes are ignored only when a default category was found
                    ' and forced.
                    ImportParams.Settings.IgnoreSourceItemAttributes = True
                Else
                    BRDebug.Append2(String.Format("Could not find Default Audio Category with reference {0} in Myriad database", Configuration.DefaultAudioCategory))
                End If
            Next

            Dim ImportResult = Await NewsDatabase.MyriadDatabase.Media.ImportMediaFileAsync(MediaId, audioFile.LocalTempLocation, ImportParams, True)
            ' Progress is cleared through the dispatch service whether or not the import
            ' succeeded.
            DispatchService.Invoke(Sub() Progress.Clear())

            If Not ImportResult.Success Then
                AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ImportAudioFileIntoMediaFailedValueErrorText, MediaId.ToInvariantString, ImportResult.FailureReason))
                Exit Function
            End If

            ' Interlocked.Increment returns the new value, which is assigned back.
            CapturedAudioCount = Interlocked.Increment(CapturedAudioCount)
            AddToLog(String.Format(My.Resources.NewsResources.ImportedValueIntoMediaForStoryText, RemoteFilename, MediaId.ToInvariantString, If(story Is Nothing, Nothing, story.Title)))
            audioFile.MediaId = MediaId
            Await UpdateLastRecordedMediaIdAsync(audioFile.MediaId)
        Catch ex As Exception
            BRDebug.AppendException2(ex)
            ' MediaId is still 0 here if the failure came before an id was obtained.
            AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ImportAudioFileIntoMediaFailedValueErrorText, MediaId, ex.Message))
        End Try
    End Function

#End Region

End Class
End Namespace
