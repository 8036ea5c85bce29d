' Replaces the audio of an existing media item with a file the client has already placed in a
' per-session staging folder, as a SignalR hub call. The caller's connection is looked up from the
' SignalR connection id, and remote editing, login and per-item edit permission are checked in
' that order. The staged path is then confined to the session's folder, and the database replaces
' the item's audio. After that the staged file is deleted, and the refreshed item is read back and
' returned with a metrics event. Every failure comes back as an ObjectResult carrying a message or
' exception, not as a thrown error.
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of Core.ICallbackSr)
    Implements Core.IVoiceTracksSr, MyriadPlayoutCore6.ICredentialsSr, MyriadRemote6.Core.IDatabaseSr,
        Core.IFavouritesSr, Core.News.INewsSr, MyriadNewsDatabaseCore6.INewsSr6, Core.IOcpSr,
        Core.IPlayHistorySr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, Core.IReportsSr,
        Core.IAnalysisSr, Core.ISessionSr, MyriadPlayoutCore6.IStationSr, Core.MyriadTasks.ITasksSr,
        Core.IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, Core.IImporterGroupsSr,
        MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr,
        MyriadPlayoutCore6.Connections.RES.IScheduleSr, Core.ISecuritySr


#Region " SetMediaItemAudio... "

    Public Async Function ReplaceMediaItemAudioFromStaging(mediaId As Integer, filename As String) As Task(Of ObjectResult(Of MediaItem)) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReplaceMediaItemAudioFromStaging
        ___BRDebug.EnterMethod2(DebugMode.Trace, "")
        Dim TraceTimer As Stopwatch = Stopwatch.StartNew()
        Dim TraceStartTime As DateTime = DateTime.UtcNow

        Try

            'get the RemoteConnection that the user is logged into...
            Dim Connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            Dim RemoteConnection As RemoteConnection = Connection
            ' Marks the connection as active before any check, so rejected calls also count as
            ' received messages.
            RemoteConnection.UpdateMessageReceivedDate()

            'METRICS - ReplaceMediaItemAudioFromStaging()
            Dim MetricsEventProperties = New Dictionary(Of String, String)

            ' The station-level editing switch is tested before the login check, so a station with
            ' editing disabled reports that even when no user is logged in.
            If Not RemoteConnection.CanRemoteEditMedia Then
                RemoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CannotReplaceMediaFileValueIntoValueMediaEditingNotEnabledForStationText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, Core.RemoteLogging.LoggingLevelEnum.Warning)
                Return New ObjectResult(Of MediaItem)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If
            If RemoteConnection.MyriadUser Is Nothing Then
                Return New ObjectResult(Of MediaItem)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNotLoggedInText)
            End If

            'check if user can edit that audio...
            If Not MyriadDatabaseCore6.DbCoreShared.CanEditMediaItem(mediaId, RemoteConnection.MyriadUser, True) Then
                ' The permission rejection is logged at Warning level, while a failed replace
                ' further down is logged at Information.
                Connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedReplaceMediaWithStagedFileNoPermissionsToEditDestinationItemText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, Core.RemoteLogging.LoggingLevelEnum.Warning)
                Return New ObjectResult(Of MediaItem)(Nothing, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditDestinationMediaItemValueText, mediaId))
            End If

            ' Staging subfolders are named by the session id without its URN prefix, e.g.
            ' "urn:uuid:abc" becomes "abc".
            Dim SubFolder As String = RemoteConnection.SessionId.Replace("urn:uuid:", "")
            Dim StagingLocation As String = Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, SubFolder, filename)
            ' A trailing separator is forced onto the folder so the prefix test can't match a
            ' sibling folder sharing the same start, e.g. "C:\Staging\abc2" against
            ' "C:\Staging\abc".
            Dim StagingFolder As String = Path.GetFullPath(Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, SubFolder)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' Rejects filenames that resolve outside the session folder, e.g. "..\abc2\x.wav"
            ' resolves to "C:\Staging\abc2\x.wav", which lacks the "C:\Staging\abc\" prefix. The
            ' comparison ignores case.
            If Not Path.GetFullPath(StagingLocation).StartsWith(StagingFolder, StringComparison.OrdinalIgnoreCase) Then
                Connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReplaceMediaWithStagedMediaFileIntoValueFailedText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, Core.RemoteLogging.LoggingLevelEnum.Warning)
                Return New ObjectResult(Of MediaItem)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.MediaCouldNotBeReplacedText)
            End If

            ' Metrics gathering is best effort: if the file can't be measured, those keys are
            ' simply left out and the replace still proceeds.
            Try
                MetricsEventProperties("originalFileExtension") = Path.GetExtension(StagingLocation)
                MetricsEventProperties("originalFileSize") = ModGeneral.ToInvariantString(___BRGeneral.GetFileLength(StagingLocation))
            Catch ex As Exception

            End Try

            Dim ImportMediaFileParams As New MyriadDatabaseCore6.MyriadMedia.ImportMediaFileParams
            ImportMediaFileParams.Flags = ImportMediaFileParams.ImportFlags.ImportAudioAndAnalyse Or ImportMediaFileParams.ImportFlags.ForRemoteTransfer
            Dim StoredAudioFormat As Multimedia6.MultimediaMethods.AudioFormatEnum = Multimedia6.MultimediaMethods.GetAudioFormatTypeFromFileExtension(StagingLocation)
            ' UpdateExisting makes the import write into the item read below rather than create a
            ' new one.
            ImportMediaFileParams.Flags = ImportMediaFileParams.Flags Or ImportMediaFileParams.ImportFlags.UpdateExisting

            Dim ExistingMediaResult As ObjectResult(Of MediaItem) = Await RemoteConnection.MyriadDatabase.Media.ReadItemAsync(mediaId)
            ' The null-conditional also covers a null result object, in which case Nothing is
            ' returned. Otherwise the failed read result is passed back unchanged, so its own
            ' error reaches the client.
            If ExistingMediaResult?.Result Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Trace, "Failed to read existing Media item")
                Return ExistingMediaResult
            ElseIf ExistingMediaResult.Result.TotalLength < TimeSpan.Zero Then
                ___BRDebug.ExitMethod2(DebugMode.Trace, "Existing Media item is empty")
                Return New ObjectResult(Of MediaItem)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ExistingMediaItemEmptySoCannotHaveAudioReplacedText)
            End If

            Dim ImportResult2 As BooleanResult = Await RemoteConnection.MyriadDatabase.Media.ReplaceMediaItemAudioAsync(ExistingMediaResult.Result, StagingLocation, ImportMediaFileParams, False, False, True)

            Dim ResultTrace As String = $"result: '{ImportResult2}'"
            ___BRDebug.Append(ResultTrace, DebugMode.Trace, DebugIndent.None)

            ' On failure the staged file is not deleted, and the client sees only the generic
            ' could-not-be-replaced message.
            If Not ImportResult2.Result Then
                Connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReplaceMediaWithStagedMediaFileIntoValueFailedText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, Core.RemoteLogging.LoggingLevelEnum.Information)
                Return New ObjectResult(Of MediaItem)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.MediaCouldNotBeReplacedText)
            End If

            ' The staged file is deleted only after a successful replace. A failed delete is
            ' ignored so the call still reports success.
            Try
                GeneralEx.DFSDelete(StagingLocation)
            Catch ex As Exception

            End Try

            Connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReplaceMediaWithStagedMediaFileIntoValueText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, Core.RemoteLogging.LoggingLevelEnum.Information)

            ' The replace has already been committed by this point, so a failed read-back gets its
            ' own message rather than the replace failure text.
            Dim MediaItem2 As MediaItem = RemoteConnection.MyriadDatabase.Media.ReadEntireItem(mediaId, True)

            If MediaItem2 Is Nothing Then
                Return New ObjectResult(Of MediaItem)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MediaItemAudioWasReplacedButCouldNotBeReadBackFromTheMediaWallText)
            End If

            ' Metrics are sent only on this success path. Early returns and exceptions send no
            ' ReplaceMediaItemAudio event.
            MetricsEventProperties("TotalLength") = CStr(MediaItem2.TotalLength.TotalMilliseconds)
            MetricsEventProperties("itemType") = MediaItem2.ItemType.ToString
            MetricsEventProperties("ConnectionHasNewsDatabase") = CStr(Connection.MyriadNewsDatabase IsNot Nothing)
            _Metrics.TrackEvent("ReplaceMediaItemAudio", MetricsEventProperties, Nothing)

            Return New ObjectResult(Of MediaItem)(MediaItem2)

        Catch ex As Exception
            ' Any exception in the method, not only a failed connection lookup, is reported here
            ' with the same text.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)

            ' The exception is wrapped in the result, so the hub call returns normally to the
            ' client instead of faulting.
            Return New ObjectResult(Of MediaItem)(ex)
        Finally
            ' Runs on every path, including the early returns that already wrote their own exit
            ' trace.
            ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        End Try

    End Function

#End Region


End Class
