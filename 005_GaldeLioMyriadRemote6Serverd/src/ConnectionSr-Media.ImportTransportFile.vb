' Server-side handlers for three client requests: importing a staged transport file into an
' existing media item, pre-checking a media mass change, and closing the news database. Each
' handler first looks up the caller's RemoteConnection from the hub connection id and refreshes
' its message-received date. Any exception becomes a result object returned to the client, so the
' client is never sent an exception. An import runs in this order: permission checks, building and
' checking the staging path, the async import, reading the item back, recording metrics and
' stamping the replication date.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Xml
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR
Imports Task = System.Threading.Tasks.Task

Partial Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    ''' <summary>
    ''' Every rejection returns an ObjectResult holding Nothing and a message. Only a completed
    ''' import that can be read back returns the MediaItem itself.
    ''' </summary>
    Public Async Function ImportTransportFileFromStaging(ByVal filename As String,
                                                         ByVal mediaId As Integer,
                                                         ByVal params As MyriadMedia.ImportTransportFileParams) As Task(Of ObjectResult(Of MediaItem)) _
        Implements IConnectionSr.ImportTransportFileFromStaging

        Try

            ' If this lookup fails, the outer Catch reports the error and returns the exception to
            ' the client.
            Dim r As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            With r
                .UpdateMessageReceivedDate()
                .AddToLog((String.Format(PlayoutStringResources.RequestToImportTransportFileIntoValueText, filename, mediaId)), AppLogItemStruct.SourceTypeEnum.Me_,
                                 RemoteLogging.LoggingLevelEnum.Verbose)
            End With

            Dim props As New Dictionary(Of String, String)


            ' The checks run in order: remote media editing must be enabled for the station, a
            ' user must be logged in, and that user must be able to edit this mediaId. A missing
            ' user is rejected without a log entry.
            With r

                ' Employ media editing permission checking logic.
                If Not r.CanRemoteEditMedia Then
                    r.AddToLog(String.Format(PlayoutStringResources.CannotImportTransportFileIntoMediaEditingNotEnabledForStationText, filename, mediaId),
                               AppLogItemStruct.SourceTypeEnum.Me_, RemoteLogging.LoggingLevelEnum.Verbose)
                    Return New ObjectResult(Of MediaItem)(Nothing, DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
                End If
                If .MyriadUser Is Nothing Then
                    Return New ObjectResult(Of MediaItem)(Nothing, PlayoutStringResources.UserNotLoggedInText)
                End If

                If Not DbCoreShared.CanEditMediaItem(mediaId, .MyriadUser, True) Then
                    r.AddToLog(String.Format(PlayoutStringResources.RejectedImportStagedTransportFileToValueNpPermissionsToEditDestinationItemText,
                                             filename, mediaId), AppLogItemStruct.SourceTypeEnum.Me_, RemoteLogging.LoggingLevelEnum.Verbose)
                    Return New ObjectResult(Of MediaItem)(Nothing, String.Format(PlayoutStringResources.NoPermissionsToEditDestinationMediaItemValueText, mediaId))
                End If

            End With


            ' Determine full path of file.
            Dim tag As String = r.SessionId.Replace("urn:uuid:", "")
            ' The path is the staging directory, then the session id with its "urn:uuid:" prefix
            ' removed, then the file name. This gives each session its own subfolder.
            Dim fullPath As String = IO.Path.Combine(My.MyWpfExtension.Application.RemoteEditServerSettings.StagingDirectory, tag, filename)
            Dim stagingFolder As String = IO.Path.Combine(My.MyWpfExtension.Application.RemoteEditServerSettings.StagingDirectory, tag)
            ' The import goes ahead only if IsStagedFileWithinFolder accepts fullPath as lying
            ' inside this session's folder. Otherwise a plain message naming the file is returned.
            If Not IsStagedFileWithinFolder(stagingFolder, fullPath) Then
                Return New ObjectResult(Of MediaItem)(Nothing, String.Format("Invalid staged file name '{0}'.", filename))
            End If

            ' These properties only feed metrics, so an error reading the extension or file length
            ' is ignored and cannot block the import.
            Try
                props("originalFileExtension") = IO.Path.GetExtension(fullPath)
                props("originalFileSize") = ModGeneral.ToInvariantString(GetFileLength(fullPath))
            Catch ex As Exception
            End Try

            ' Issue 13045: Force items imported from transport file to also re-compress audio, 
            '              to ensure a consistent audio level is produced across the Myriad library.
            params.Flags = params.Flags Or MyriadMedia.ImportTransportFileParams.ImportFlags.DoCompression

            ' The import runs with the forced compression flag added. From here, result.Success
            ' alone decides which path is taken.
            Dim result As MyriadMedia.ImportMediaFileResult = Await r.MyriadDatabase.Media.ImportTransportFileAsync(mediaId, fullPath, params, True)
            Debug.Append($"result: '{result}'")

            ' The log entry joins the formatted message with FailureReason. The client receives
            ' only FailureReason.
            If Not result.Success Then
                r.AddToLog(String.Concat(String.Format(PlayoutStringResources.ImportStagedTransportFile0IntoFailedText, filename, mediaId), result.FailureReason),
                            AppLogItemStruct.SourceTypeEnum.Me_, RemoteLogging.LoggingLevelEnum.Message)
                Return New ObjectResult(Of MediaItem)(Nothing, result.FailureReason)
            End If

            ' Otherwise, update client with RES log entry.
            r.AddToLog(String.Format(PlayoutStringResources.ImportStagedTransportFileIntoValueText, filename, mediaId),
                       AppLogItemStruct.SourceTypeEnum.Me_, RemoteLogging.LoggingLevelEnum.Message)

            ' Read back media item from database and return to client.
            Dim newItem As MediaItem = r.MyriadDatabase.Media.ReadEntireItem(mediaId, True)
            ' The import can succeed and the read-back still return Nothing. In that case the
            ' client gets a message instead of the item.
            If newItem Is Nothing Then
                Return New ObjectResult(Of MediaItem)(Nothing, PlayoutStringResources.MediaItemImportedButCouldNotBeReadBackFromTheMediaWallText)
            End If

            props("SourceType") = "TransportFile"
            ' The length is sent in milliseconds. For example, an item lasting 3 minutes 30
            ' seconds becomes "210000".
            props("TotalLength") = CStr(newItem.TotalLength.TotalMilliseconds)
            props("itemType") = newItem.ItemType.ToString
            props("ConnectionHasNewsDatabase") = CStr(r.MyriadNewsDatabase IsNot Nothing)
            Me._Metrics.TrackEvent("ImportMediaItem", props, Nothing)

            ' This runs only after a successful import. The null-conditional calls skip the stamp
            ' if the database or its settings are missing.
            If r.IsReplicationClient() Then
                r.MyriadDatabase?.DatabaseSettings?.SetLastMediaReplicationDate(Date.UtcNow)
            End If

            Return New ObjectResult(Of MediaItem)(newItem)

        Catch ex As Exception
            Debug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New ObjectResult(Of MediaItem)(ex)
        End Try

    End Function

    ''' <summary>
    ''' AttributesStationId is copied from the argument only when the argument is positive and
    ''' params still holds 0. For example, an argument of 4 with params at 0 sets it to 4, but
    ''' params at 7 stays 7.
    ''' </summary>
    Public Async Function PreMassChangeCheck(ByVal attributesStationId As Integer, ByVal params As MyriadDatabaseCore6.Media.MassChange.MassChangeMediaParams) As Task(Of BooleanResult) _
        Implements IConnectionSr.PreMassChangeCheck

        ' This gives the Async function an await. The rest of the body runs synchronously.
        Await Task.CompletedTask

        Try

            If attributesStationId > 0 AndAlso params.AttributesStationId = 0 Then
                params.AttributesStationId = attributesStationId
            End If

            Dim r As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            r.UpdateMessageReceivedDate()
            ' Nothing is read from this call's return value. So True means only that the check
            ' finished without throwing, and any exception's message is returned as a False
            ' result.
            CheckCanMassChangeMedia(r, params)
            Return BooleanResult.TrueResult()

        Catch ex As Exception
            Debug.Append(ex.Message)
            Return New BooleanResult(False, ex.Message)
        End Try
    End Function

    Public Async Function CloseNewsDatabase() As Task(Of VoidResult) _
        Implements Core.News.INewsSr.CloseNewsDatabase

        Try
            Dim r As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            r.UpdateMessageReceivedDate()

            Try
                ' Leaving the "News" group is best-effort. A failure here is ignored so the
                ' database is still closed.
                Await Me.Groups.Remove(Me.Context.ConnectionId, "News")
            Catch ex As Exception
            End Try

            r.CloseNewsDatabase()

        Catch ex As Exception
            Debug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New VoidResult(ex)
        End Try

        ' This success result is reached only when nothing in the Try threw.
        Return New VoidResult()
    End Function


End Class
