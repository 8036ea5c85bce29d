' Gives remote SignalR clients three media operations as part of the hub class: copying chosen
' attributes from one station to other stations for a batch of media items, emptying the media
' recycle bin, and reading pool track details. Each method first finds the caller's
' RemoteConnection from the SignalR connection id and marks that a message arrived. It then hands
' the work to that connection's database object. Any exception is caught and sent back inside a
' result object instead of being thrown to the client. The copy and empty operations refuse to run
' unless the connection allows remote media editing.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadDatabaseCore6.PromoOnly
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

    ''' <summary>
    ''' Every path returns a CopyResult, and a rejection sets only FailMessage. The caller's
    ''' mediaIds list is filtered in place, so it loses any ids the user cannot edit before the copy
    ''' runs.
    ''' </summary>
    Public Async Function MassCopyMediaItemAttributes(mediaIds As List(Of Integer), selectedAttributes As List(Of AttributeTypeInfo.AttributesTypeEnum), sourceStationId As Integer, destStationIds As List(Of Integer)) As Task(Of MediaItemAttributeCopier.CopyResult) Implements IMediaSr.MassCopyMediaItemAttributes

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            If Not remoteConnection.CanRemoteEditMedia Then

                remoteConnection.AddToLog(My.Resources.PlayoutStringResources.RejectedCopyMediaAttributesMediaEditingNotEnabledForStationText, AppLogItemStruct.SourceTypeEnum.Myriad6ResRemoteServer, LoggingLevelEnum.info)

                Return New MediaItemAttributeCopier.CopyResult With {.FailMessage = My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText}
            End If

            ' The loop walks a copy made by ToList, because removing from the list that For Each
            ' is walking would throw. For example, ids {5, 7, 9} with 7 not editable leave {5, 9},
            ' and the Count of 2 goes into the log below.
            For Each mediaId In mediaIds.ToList
                If DbCoreShared.CanEditMediaItem(mediaId, remoteConnection.MyriadUser, True) = False Then
                    mediaIds.Remove(mediaId)
                End If
            Next

            If mediaIds.Count = 0 Then
                remoteConnection.AddToLog(My.Resources.PlayoutStringResources.RejectedCopyMediaAttributesNoEditableMediaIDsSuppliedErrorText, AppLogItemStruct.SourceTypeEnum.Myriad6ResRemoteServer, LoggingLevelEnum.info)

                Return New MediaItemAttributeCopier.CopyResult With {.FailMessage = My.Resources.PlayoutStringResources.NoneOfTheSuppliedMediaItemsCanBeEditedText}
            End If

            ' The copier is built once per connection, on first use, and reused on later calls. It
            ' is bound to that connection's database.
            If remoteConnection.MediaItemAttributeCopier Is Nothing Then
                remoteConnection.MediaItemAttributeCopier = New MediaItemAttributeCopier(remoteConnection.MyriadDatabase)
            End If

            remoteConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.CopyingCategoryAttributesFromStationToStationsForMediaItemsText, sourceStationId, String.Join(", ", destStationIds), mediaIds.Count), AppLogItemStruct.SourceTypeEnum.Myriad6ResRemoteServer, LoggingLevelEnum.normal)

            Dim copier As MediaItemAttributeCopier = remoteConnection.MediaItemAttributeCopier

            ' By copying the entire item we avoid the issue where the item's station is different from the copying source station (which wouldn't save any changes to the original item)
            Dim itemsData As ObjectResult(Of MediaItems) = Await remoteConnection.MyriadDatabase.Media.ReadItemsAsync(mediaIds, sourceStationId, False, MediaItemAdditionalInfoEnum.Attributes)

            ' The null-conditional covers both a missing read result and a result with no items,
            ' and the returned CopyResult is built from that read result.
            If itemsData?.Result Is Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Verbose, "Failed to read items", "MassCopyMediaItemAttributes", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 953)
                Return New MediaItemAttributeCopier.CopyResult(itemsData)
            End If

            ' ChangedItems and Warnings from this result set which log message is written next.
            Dim result As MediaItemAttributeCopier.CopyResult = Await copier.CopyItemAttributesAsync(itemsData.Result.ToList, selectedAttributes, sourceStationId, destStationIds, True)

            ' For example, 3 changed items and 1 warning log the warning text with 3 and 1, while
            ' no warnings log only the changed count.
            If result.Warnings.Any Then
                remoteConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.ValueItemsWereUpdatedWithValueWarningsText, result.ChangedItems.Count, result.Warnings.Count), AppLogItemStruct.SourceTypeEnum.Myriad6ResRemoteServer, LoggingLevelEnum.normal)
            Else
                remoteConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.ValueItemsWereUpdatedText, result.ChangedItems.Count), AppLogItemStruct.SourceTypeEnum.Myriad6ResRemoteServer, LoggingLevelEnum.normal)
            End If

            Return result

        Catch ex As Exception
            ' Any failure, including the connection lookup, ends here and comes back as a
            ' CopyResult built from the exception.
            ___BRDebug.ReportError(Nothing, ex.Message, ex, True, False)
            Return New MediaItemAttributeCopier.CopyResult(ex)
        End Try

    End Function

    Public Async Function EmptyRecycleBin() As Task(Of BooleanResult) Implements IMediaSr.EmptyRecycleBin

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            ' This is the same station-level editing check that the attribute copy uses. It runs
            ' first, so a station without remote editing gets that message before any permission
            ' message.
            If remoteConnection.CanRemoteEditMedia = False Then
                remoteConnection.AddToLog(My.Resources.PlayoutStringResources.RejectedEmptyRecycleBinMediaEditingNotEnabledForStationText, AppLogItemStruct.SourceTypeEnum.Myriad6ResRemoteServer, LoggingLevelEnum.info)
                Return New BooleanResult(False, My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If

            ' Emptying the bin also needs the user's database settings permission, which the
            ' attribute copy does not need. This rejection is written to debug output instead of
            ' the connection log.
            If remoteConnection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then

                DEBUGOUT("Doesn't have CanEditDatabaseSettings permissions")
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoPermissionsToEmptyTheRecycleBinNeedEditDatabaseSettingsPermissionsText)
            End If

            ' The current Azure storage connection state is read at call time and passed to the
            ' cleanup. The Boolean it returns decides which log entry is written and becomes the
            ' returned result.
            Dim bResult As Boolean = Await remoteConnection.MyriadDatabase.Media.CleanupMediaRecycleFolderAsync(AzureStorage.IsConnected, True)

            If bResult Then
                remoteConnection.AddToLog(My.Resources.PlayoutStringResources.EmptiedRecycleBinText, AppLogItemStruct.SourceTypeEnum.Myriad6ResRemoteServer, LoggingLevelEnum.normal)
            Else
                remoteConnection.AddToLog(My.Resources.PlayoutStringResources.EmptyRecycleBinFailedText, AppLogItemStruct.SourceTypeEnum.Myriad6ResRemoteServer, LoggingLevelEnum.normal)
            End If

            ' The event is tracked after cleanup whether it succeeded or failed. Rejected requests
            ' and exceptions skip it.
            _Metrics.TrackEvent("EmptyRecycleBin")
            Return New BooleanResult(bResult)

        Catch ex As Exception
            ' Any exception, from the lookup or from the cleanup, is returned as a false result
            ' carrying that exception.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            Return New BooleanResult(False, ex)
        End Try

    End Function

    Public Async Function RequestPoolTrackInfo(poolTrackId As Integer) As Task(Of ObjectResult(Of TrackListingBase)) Implements IMediaSr.RequestPoolTrackInfo

        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            ' No editing or permission check guards this read. Any connection that can be resolved
            ' gets the database's result returned unchanged.
            Return Await remoteConnection.MyriadDatabase.Media.RequestPoolTrackInfoAsync(poolTrackId)

        Catch ex As Exception
            ' As in the other methods, a failed lookup or read becomes an ObjectResult carrying
            ' the exception instead of an error raised to the client.
            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex)
            Return New ObjectResult(Of TrackListingBase)(ex)
        End Try

    End Function

End Class
