Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Imports GaldeLio.Common6
Imports GaldeLio.Common6.LogEngine
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.MyriadMediaItemsCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Playout
Imports GaldeLio.MyriadPlayoutCore6.RemoteClient6
Imports GaldeLio.MyriadPlayoutCore6.TextToSpeech
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Multimedia6
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements News.INewsSr
    Implements INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements IStationSr
    Implements MyriadTasks.ITasksSr
    Implements IConnectionSr
    Implements MyriadPlayoutCore6.Connections.RES.IDirectorySr
    Implements IImporterGroupsSr
    Implements ILogSr
    Implements IMediaSr
    Implements IScheduleSr
    Implements ISecuritySr




    ''' <summary>
    ''' Imports an image file that the client has already placed in its session's staging folder,
    ''' and attaches it to a media item as the given image number. The request must pass four checks
    ''' in turn: remote media editing is on for the station, a user is logged in, that user may edit
    ''' the item, and the filename resolves inside the staging folder. Only then is the database
    ''' import run.
    ''' </summary>
    Public Function ImportMediaImageFromStaging(filename As String, mediaId As Integer, imageNumber As Integer) As ObjectResult(Of MediaImage) Implements IMediaSr.ImportMediaImageFromStaging
        Using New MethodReporter("ImportMediaImageFromStaging")
            Dim stopWatch As Stopwatch = Stopwatch.StartNew
            Dim startTimeUTC As Date = Date.UtcNow
            Try

                ' The connection lookup sits inside the Try, so a session with no connection ends
                ' in the Catch below and returns an exception result rather than throwing to the
                ' hub.
                Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                connection.UpdateMessageReceivedDate()

                Dim metadata As New Dictionary(Of String, String)

                ' The station-level switch is checked first, so a station with editing disabled
                ' refuses the request even for a logged-in user with edit rights.
                If Not connection.CanRemoteEditMedia Then
                    connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.CannotImportMediaImageMediaEditingNotEnabledForStationText, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Warning)
                    Return New ObjectResult(Of MediaImage)(Nothing, My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
                End If

                ' The user check comes before CanEditMediaItem, so the permission test always
                ' receives a user.
                If connection.MyriadUser Is Nothing Then Return New ObjectResult(Of MediaImage)(Nothing, My.Resources.PlayoutStringResources.UserNotLoggedInText)

                ' check user permissions
                If Not DbCoreShared.CanEditMediaItem(mediaId, connection.MyriadUser, True) Then
                    ' A refusal is logged as a warning naming both the staged filename and the
                    ' destination media id, and the caller gets a message naming the media id
                    ' only.
                    connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.RejectedImportStagedMediaImageNoPermissionsToEditDestinationItemText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Warning)
                    Return New ObjectResult(Of MediaImage)(Nothing, String.Format(My.Resources.PlayoutStringResources.NoPermissionsToEditDestinationMediaItemValueText, mediaId))
                End If

                ' Each session stages into its own subfolder, named by the session id with the
                ' "urn:uuid:" prefix removed, so one client cannot reach another session's uploads
                ' by a plain relative name.
                Dim stagingFolder As String = Path.Combine(My.Application.RemoteEditServerSettings.StagingDirectory, connection.SessionId.Replace("urn:uuid:", ""))
                ' The filename comes from the client, and Path.Combine returns a rooted second
                ' argument unchanged. That makes the containment check on the next line the only
                ' bound on where the file is read from.
                Dim fullFilename As String = Path.Combine(stagingFolder, filename)

                If Not IsPathInsideFolder(fullFilename, stagingFolder) Then
                    Return New ObjectResult(Of MediaImage)(Nothing, "Invalid filename")
                End If

                connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.ImportingStagedMediaImageFileIntoValueText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Information)
                ' The database layer does the actual import. A Nothing result is the only failure
                ' signal checked here, and nothing is read back in that case.
                Dim result = connection.MyriadDatabase.Media.ImportImageForMediaItem(mediaId, fullFilename, imageNumber, True)

                Debug.Append("result: '" & If(result Is Nothing, "null", result.ToString) & "'")

                ' A failed import is logged at Information level, not Warning, and the caller gets
                ' the bare text "Failed" rather than a resource string.
                If result Is Nothing Then
                    connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.ImportStagedMediaImageFileIntoValueFailedText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Information)
                    Return New ObjectResult(Of MediaImage)(Nothing, "Failed")
                End If

                connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.ImportStagedMediaImageFileIntoValueText, filename, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Information)
                ' The image is read back from the database after the import, so the caller
                ' receives the stored record rather than anything built from the staged file. If
                ' it cannot be read, the import still stands, but the call reports failure.
                Dim itemImage = connection.MyriadDatabase.Media.ReadItemImage(mediaId, imageNumber)
                If itemImage Is Nothing Then Return New ObjectResult(Of MediaImage)(Nothing, My.Resources.PlayoutStringResources.MediaItemImportedButCouldNotBeReadBackFromTheMediaWallText)
                ' The read-back result is passed through SanitiseMediaImage and then returned as
                ' is, so the caller gets the ObjectResult produced by ReadItemImage rather than a
                ' new wrapper.
                SanitiseMediaImage(itemImage.Result)

                ' The metrics event is recorded only on the success path, after the image has been
                ' read back.
                _Metrics.TrackEvent("ImportMediaImage", metadata, Nothing)

                Return itemImage

            Catch ex As Exception
                ' Any exception in the method is reported under this same message and returned
                ' wrapped in the result, whatever its cause.
                Debug.ReportError("couldn't find connection", ex)
                Return New ObjectResult(Of MediaImage)(ex)
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Decides containment on fully resolved paths. Both arguments go through GetFullPath, so ".."
    ''' segments are collapsed before the prefix test, and a rooted candidate is tested as given.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(candidatePath As String, folder As String) As Boolean
        ' Any trailing separators are trimmed and exactly one is added back. For folder
        ' "C:\Staging\ab\" the root becomes "C:\Staging\ab\", so "C:\Staging\abc\f.png" fails the
        ' test. The folder itself, with no file part, also fails, because it lacks the trailing
        ' separator.
        Dim folderRoot As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullCandidate As String = Path.GetFullPath(candidatePath)
        ' The comparison ignores case, so paths that differ only in letter case are treated as
        ' inside the folder.
        Return fullCandidate.StartsWith(folderRoot, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Removes a change notification registered on this connection, using the reference the client
    ''' holds. There is no edit-permission check, and any exception, including a missing connection,
    ''' is returned inside the VoidResult.
    ''' </summary>
    Public Function RemoveMediaChangeNotification(notificationReference As Integer) As VoidResult Implements IMediaSr.RemoveMediaChangeNotification
        Try

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            connection.RemoveMediaChangeNotification(notificationReference)

            Return New VoidResult

        Catch ex As Exception
            Return New VoidResult(ex)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload: no validity time and seed 0 are passed on to the full overload.
    ''' </summary>
    Public Function ResolveActualMediaToPlay(item As MediaItem) As ObjectResult(Of ResolveActualMediaToPlayResults) Implements IMediaSr.ResolveActualMediaToPlay
        Return ResolveActualMediaToPlay(item, Nothing, 0)
    End Function

    ''' <summary>
    ''' Convenience overload: the given validity time and seed 0 are passed on to the full overload.
    ''' </summary>
    Public Function ResolveActualMediaToPlay(item As MediaItem, validForDateTimeUtc As Date?) As ObjectResult(Of ResolveActualMediaToPlayResults) Implements IMediaSr.ResolveActualMediaToPlay
        Return ResolveActualMediaToPlay(item, validForDateTimeUtc, 0)
    End Function

    ''' <summary>
    ''' Resolves which media should actually play for an item by delegating to the shared media
    ''' engine with this connection's station context. The validity time and random seed are passed
    ''' through unchanged.
    ''' </summary>
    Public Function ResolveActualMediaToPlay(item As MediaItem, validForDateTimeUtc As Date?, randomGeneratorSeed As Integer) As ObjectResult(Of ResolveActualMediaToPlayResults) Implements IMediaSr.ResolveActualMediaToPlay
        Using New MethodReporter("ResolveActualMediaToPlay")
            Try

                Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                connection.UpdateMessageReceivedDate()

                ' Negative station ids are clamped before the engine call. A connection with
                ' StationId -1 resolves as station 0, and the same applies to the attributes
                ' station.
                Dim stationId = Max(connection.StationId, 0)
                Dim attributesStationId = Max(connection.AttributesStationId, 0)

                Dim result = MyriadMediaEngineCore6.MediaEngCoreShared.ResolveActualMediaToPlay(item, stationId, attributesStationId, validForDateTimeUtc, randomGeneratorSeed)

                Return New ObjectResult(Of ResolveActualMediaToPlayResults)(result)

            Catch ex As Exception
                Debug.ReportError("couldn't find connection", ex)
                Return New ObjectResult(Of ResolveActualMediaToPlayResults)(ex)
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Reports the progress of a background conversion by its request guid. The connection is
    ''' looked up only to mark activity and does not scope the lookup.
    ''' </summary>
    Public Function GetFileConversionProgress(requestGuid As String) As ObjectResult(Of ConversionProgress) Implements IMediaSr.GetFileConversionProgress
        Using New MethodReporter("GetFileConversionProgress")
            Try

                Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                connection.UpdateMessageReceivedDate()

                ' Guid.Parse throws on a malformed string. That exception is caught below and
                ' returned as a failed result.
                Dim result As ConversionProgress = MyriadRemote6.Core.ConversionManager.GetStatusFromGuid(Guid.Parse(requestGuid))

                ' A guid the ConversionManager no longer knows returns a failure whose message
                ' says the request either finished or failed, so callers polling past completion
                ' see this rather than an exception.
                If result Is Nothing Then Return New ObjectResult(Of ConversionProgress)(Nothing, String.Format(My.Resources.PlayoutStringResources.ConversionRequestNotFoundEitherRanToCompletionOrFailedText, requestGuid))

                Debug.Append(String.Format("{0} progress: {1} status:{2}", requestGuid, result.Progress, result.Status))

                Return New ObjectResult(Of ConversionProgress)(result)

            Catch ex As Exception
                Debug.ReportError("couldn't find connection", ex)
                Return New ObjectResult(Of ConversionProgress)(ex)
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Deserialises a JObject into the requested type. Type names embedded in the JSON are honoured
    ''' and resolved through LibraryTypesBinder. A Nothing input returns Nothing. Because the Catch
    ''' is empty and the function then ends, any deserialisation failure also yields the default
    ''' value of t.
    ''' </summary>
    Private Function GetItemFromJObject(Of t)(jItem As JObject) As t
        If jItem Is Nothing Then Return Nothing
        Try
            ' A new serializer is built on every call, with the same settings as
            ' GetClockFromJObject.
            Dim jSerializer As New JsonSerializer With {.TypeNameHandling = TypeNameHandling.Auto, .SerializationBinder = New LibraryTypesBinder()}

            Return jSerializer.Deserialize(Of t)(New JTokenReader(jItem))
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Deserialises a clock from a JObject with the same type-name settings as GetItemFromJObject.
    ''' Unlike that method, it has no Try, so a failure here propagates to the caller.
    ''' </summary>
    Private Function GetClockFromJObject(jClock As JObject) As Schedule.Clock
        If jClock Is Nothing Then Return Nothing
        Dim jSerializer As New JsonSerializer With {.TypeNameHandling = TypeNameHandling.Auto, .SerializationBinder = New LibraryTypesBinder()}

        Dim x As Schedule.Clock = jSerializer.Deserialize(Of Schedule.Clock)(New JTokenReader(jClock))

        Return x
    End Function

    ''' <summary>
    ''' Serialises a clock to JSON with JsonConvert's default settings. No connection is needed, and
    ''' a Nothing clock is refused before any work.
    ''' </summary>
    Public Function GetClockSerialization(clock As Schedule.Clock) As StringResult Implements IScheduleSr.GetClockSerialization
        If clock Is Nothing Then
            Return New StringResult(Nothing, My.Resources.PlayoutStringResources.NoClockWasSuppliedText)
        End If
        Try
            ' The text produced here is the format that GetClockFromSerialization parses, which
            ' also uses JsonConvert's default settings.
            Dim result As String = JsonConvert.SerializeObject(clock)
            Return New StringResult(result)
        Catch ex As Exception
            Return New StringResult(Nothing, ex)
        End Try
    End Function

    Public Function GetClockFromSerialization(serialization As String) As ObjectResult(Of Schedule.Clock) Implements IScheduleSr.GetClockFromSerialization
        ' Empty or whitespace-only input is refused before the connection is looked up, so it
        ' returns a message rather than an exception.
        If String.IsNullOrWhiteSpace(serialization) Then
            Return New ObjectResult(Of Schedule.Clock) With {.FailMessage = My.Resources.PlayoutStringResources.NoSerializationStringWasSuppliedText}
        End If

        Try

            ' The outer Try covers only the connection lookup and reports through Debug. The inner
            ' Try returns parse and population failures without reporting them.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            Try
                ' If the text is the JSON literal null, this yields Nothing, and the next line's
                ' assignment throws into the inner Catch.
                Dim importClock As Schedule.Clock = JsonConvert.DeserializeObject(Of Schedule.Clock)(serialization)

                ' The imported clock's reference is cleared, and it is rebound to the calling
                ' connection's station, so it is detached from wherever it was serialised.
                importClock.ClockReference = Nothing
                importClock.StationId = connection.StationId
                ' The imported-marker text is appended and the result trimmed. "Breakfast" becomes
                ' "Breakfast" followed by a space and the marker. A Nothing name concatenates as
                ' empty, leaving just the marker after the trim.
                importClock.ClockName = (importClock.ClockName & " " & My.Resources.GeneralResources.ImportedWithBracketsText).Trim

                ' Attributes are filled in from the connection's attributes station, which may
                ' differ from StationId, before the clock is returned.
                connection.MyriadDatabase.ScheduleStorage.PopulateClockWithAttributes(importClock, connection.AttributesStationId)

                Return New ObjectResult(Of Schedule.Clock)(importClock)
            Catch ex As Exception
                Return New ObjectResult(Of Schedule.Clock)(ex)
            End Try

        Catch ex As Exception
            Debug.ReportError("couldn't find connection", ex)
            Return New ObjectResult(Of Schedule.Clock)(ex)
        End Try
    End Function

    ''' <summary>
    ''' Applies the media range's normalisation to one media item. Depending on a database setting,
    ''' it either stores a calculated gain in the item's levels or rewrites the audio file itself at
    ''' the target level.
    ''' </summary>
    Public Function NormaliseMediaItem(mediaId As Integer) As BooleanResult Implements INewsSr.NormaliseMediaItem
        Using New MethodReporter("NormaliseMediaItem(mediaId:" & mediaId & ")")

            Debug.AppendStartConstructorLine()
            Debug.Append("mediaId", mediaId)
            Debug.AppendEndLine()

            Dim result As BooleanResult = BooleanResult.FalseResult
            Try

                Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                connection.UpdateMessageReceivedDate()

                Dim database As MyriadDatabase = connection.MyriadDatabase

                ' The same gating order as the image import: station editing switch first, then
                ' the per-item permission.
                If Not connection.CanRemoteEditMedia Then
                    connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.RejectedNormaliseMediaMediaEditingNotEnabledForStationText, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Warning)
                    Return New BooleanResult(False, My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
                End If

                ' check user permissions
                If Not DbCoreShared.CanEditMediaItem(mediaId, connection.MyriadUser, True) Then
                    connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.RejectedNormaliseMediaNoPermissionsToEditDestinationItemText, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Warning)
                    Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.NoPermissionsToEditTheMediaItemValueText, mediaId))
                End If

                ' The whole item is read because both branches need its levels, location or audio
                ' format.
                Dim item As MediaItem = database.Media.ReadEntireItem(mediaId, True)
                Dim resultDetail = If(item Is Nothing, "nothing", item.ToString)

                If item Is Nothing Then
                    Debug.Append("Result", resultDetail)
                    Return New BooleanResult(False, My.Resources.PlayoutStringResources.FailedToReadMediaItemText)
                End If

                Dim mediaRange As MediaRange = database.Media.ReadMediaRangeForId(mediaId)

                ' Items outside every media range have no target level, so normalisation is
                ' refused.
                If mediaRange Is Nothing Then Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.MediaIdNotInAMediaRangeNoNormalisationSettingsText, mediaId)) ' need to know what the recommended normalisation level is

                If mediaRange.Settings.Normalisation Is Nothing Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoNormalisationSettingsForMediaRangeText)

                ' When this setting is off, the method only calculates and stores a gain and
                ' leaves the audio untouched. When it is on, it skips to the file rewrite below.
                Dim normaliseAndUpdate As Boolean = (database.DatabaseSettings.Media.PermanentlyProcessMediaDuringImport)

                ' for easier debugging, break out the 2 halves of the normalise process
                If normaliseAndUpdate = False Then

                    'Calculate gain needed to achieve normalisation level
                    If item.Levels?.LevelsSummary Is Nothing Then 'No levels summary so need to scan file for levels

                        Dim scanFileForLevels As New ScanFileForLevels
                        ' Levels are scanned from the file only when the item has no stored
                        ' summary, so items already analysed skip the scan.
                        Dim scanResult = scanFileForLevels.ScanFile(item.MediaLocation, MultimediaApi.ConvertPercentageToDecibels(0.5), Nothing, Nothing)

                        ' If the scan returns nothing, or its own message is Nothing, the generic
                        ' scan-failure text is returned instead.
                        If scanResult Is Nothing OrElse scanResult.Result = False Then Return New BooleanResult(False, If(scanResult?.FailOrExceptionMessage(), My.Resources.PlayoutStringResources.FailedToScanMediaFileErrorText))

                        If scanFileForLevels?.Levels IsNot Nothing Then
                            If item.Levels Is Nothing Then item.Levels = New MediaItemLevels
                            ' The scanned summary is rounded to one decimal place before it is
                            ' stored on the item, creating the Levels object if needed.
                            item.Levels.LevelsSummary = scanFileForLevels.Levels.RoundValuesToDecimalPlaces(1)

                        End If
                    End If

                    'Calculate gain for normalsation
                    If item.Levels?.LevelsSummary IsNot Nothing Then

                        Dim originalCustomGaindB = item.Levels.CustomGaindB

                        ' The gain is derived from the range's normalisation settings and the
                        ' item's level summary.
                        Dim customGaindB = MyriadMedia.GetCustomGainForLevels(mediaRange.Settings.Normalisation, item.Levels.LevelsSummary)

                        ' A zero or absent gain is stored as Nothing, so "no adjustment" has a
                        ' single form. A calculated 2.5 is stored as 2.5, and 0.0 becomes Nothing.
                        If customGaindB.HasValue AndAlso Not customGaindB.Equals(0.0) Then
                            item.Levels.CustomGaindB = customGaindB
                        Else
                            item.Levels.CustomGaindB = Nothing
                        End If

                        'Write media to database. Try to only call write if gain value has changed.
                        If item.Levels.CustomGaindB.HasValue <> originalCustomGaindB.HasValue OrElse item.Levels.CustomGaindB.HasValue AndAlso originalCustomGaindB.HasValue AndAlso item.Levels.CustomGaindB.Value <> originalCustomGaindB.Value Then
                            ' A write happens only when the gain changed. Original Nothing and new
                            ' 2.5 writes; 2.5 and 2.5 skips; Nothing and Nothing skips. Only the
                            ' levels are written.
                            database.Media.WriteItem(item, MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.LevelsOnly)
                        End If

                    End If

                    ' True is also returned when no level summary could be obtained, in which case
                    ' nothing was stored.
                    Return BooleanResult.TrueResult
                End If

                ' The temp file goes in the media file's own folder, with the extension for the
                ' item's audio format, so the later move stays within one folder.
                Dim tempFileName As String = General.GetTempFilename(Path.GetDirectoryName(item.MediaLocation), MultimediaMethods.GetAudioFileExtension(item.AudioFormat.FormatType))

                Using copier As New CopyAudioFileNAudio

                    Try
                        copier.AutoTop = False 'set to no topping when processing the file when dealing with RES,
                        copier.Normalise = True
                        copier.NormalisationMode = mediaRange.Settings.Normalisation.Mode ' Media.Settings.NormalisationMode
                        copier.NormalisationdB = mediaRange.Settings.Normalisation.LeveldB 'Media.Settings.NormalisationLeveldB

                        Dim copyParams As New CopyAudioFileParams
                        copyParams.DestinationFormat = item.AudioFormat
                        ' The destination format is the item's current format, so the copy changes
                        ' levels but not format.
                        Dim copyResult As CopyResultEnum = copier.CopyAudioFile(item.MediaLocation, tempFileName, copyParams, True) 'copy media to temp file

                        If copyResult = CopyResultEnum.OK Then ' if media copied OK to temp file then copy the temp file over the original

                            ' The original is deleted first because File.Move throws when the
                            ' destination already exists. The normalised temp file then takes the
                            ' original name.
                            GeneralEx.DFSDelete(item.MediaLocation)
                            File.Move(tempFileName, item.MediaLocation)
                            ' The async last-updated write is waited on synchronously, so the True
                            ' result is returned only after it finishes.
                            database.Media.WriteItemLastUpdatedAsync(item.MediaId, Date.UtcNow, True).GetAwaiter().GetResult()

                            Return BooleanResult.TrueResult

                        ElseIf copyResult = CopyResultEnum.CompletedWithCancellation Then

                            ' A cancelled copy returns the cancellation text. Any other non-OK
                            ' result returns the enum name as the message.
                            Return New BooleanResult(False, My.Resources.GeneralResources.OperationCancelledText)
                        Else
                            Return New BooleanResult(False, copyResult.ToString)
                        End If

                    Catch ex As Exception

                        Debug.ReportError("normalising audio", ex, True)
                        Return New BooleanResult(False, ex.Message)
                    Finally
                        ' After a successful move the temp file no longer exists, so this clean-up
                        ' only acts on failure paths. Delete errors are swallowed so they cannot
                        ' replace the method's result.
                        If File.Exists(tempFileName) Then
                            Try
                                GeneralEx.DFSDelete(tempFileName) 'delete temp file if it still exists
                            Catch ex2 As Exception

                            End Try
                        End If
                    End Try

                End Using

            Catch ex As SecurityException
                ' Security and general failures both return a plain False with no message,
                ' differing only in what is reported to Debug.
                Debug.ReportError("couldn't find connection", ex)
                Return BooleanResult.FalseResult
            Catch ex As Exception
                Debug.ReportError("failed to normalise audio", ex)
                Return BooleanResult.FalseResult
            Finally
            End Try
        End Using
    End Function

End Class
