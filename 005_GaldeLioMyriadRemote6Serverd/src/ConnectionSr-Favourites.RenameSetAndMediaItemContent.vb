' Serves three SignalR hub requests from a remote client: renaming a favourites set, removing a
' media item's content, and copying chosen attributes of a media item from one station to others.
' Each method looks up the caller's RemoteConnection by the SignalR connection id and records that
' a message arrived. It then checks login or permissions and hands the work to the connection's
' favourites model, media database or attribute copier. Failures come back as result objects
' rather than exceptions, because each method catches every Exception, and the debug trace entered
' at the start is always exited in Finally.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.FavouritesSet
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports MyriadFavouritesSet = GaldeLio.MyriadDatabaseCore6.FavouritesSet.MyriadFavouritesSet
Imports RESStringResources = GaldeLio.MyriadRemote6.Serverd.My.Resources.RESStringResources
Imports ValueItem = GaldeLio.MyriadMediaEngineCore6.MediaItem

Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr,
        GaldeLio.MyriadPlayoutCore6.ICredentialsSr,
        GaldeLio.MyriadRemote6.Core.IDatabaseSr,
        GaldeLio.MyriadRemote6.Core.IFavouritesSr,
        GaldeLio.MyriadRemote6.Core.News.INewsSr,
        GaldeLio.MyriadNewsDatabaseCore6.INewsSr6,
        GaldeLio.MyriadRemote6.Core.IOcpSr,
        GaldeLio.MyriadRemote6.Core.IPlayHistorySr,
        GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager,
        GaldeLio.MyriadRemote6.Core.IReportsSr,
        GaldeLio.MyriadRemote6.Core.IAnalysisSr,
        GaldeLio.MyriadRemote6.Core.ISessionSr,
        GaldeLio.MyriadPlayoutCore6.IStationSr,
        GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr,
        GaldeLio.MyriadRemote6.Core.IConnectionSr,
        GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr,
        GaldeLio.MyriadRemote6.Core.IImporterGroupsSr,
        GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr,
        GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr,
        GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr,
        GaldeLio.MyriadRemote6.Core.ISecuritySr

#Region "Favourites"

    ''' <summary>
    ''' Renames a personal or shared favourites set found by its current title. The checks run in a
    ''' fixed order (login, favourites loaded, both titles non-blank, set type and edit permission),
    ''' and the first one that fails ends the call with a failure result.
    ''' </summary>
    Public Async Function RenameFavouritesSet(setType As DbCoreShared.FavouritesTypeEnum, title As String, newTitle As String) As Task(Of BooleanResult) Implements GaldeLio.MyriadRemote6.Core.IFavouritesSr.RenameFavouritesSet
        Dim method As DebugMode = ___BRDebug.EnterMethod(, , , , 354)
        Try
            ' The Catch below reports every exception with the could-not-find-connection text,
            ' whichever step actually raised it.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            ' A user counts as logged in only with a directory database and directory permissions
            ' on the user as a Contact; the ?. makes a Nothing user count as not logged in.
            If remoteConnection.DirectoryDatabase Is Nothing OrElse (DirectCast(remoteConnection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing) Then
                ___BRDebug.Append("Not logged in", method)
                Return New BooleanResult(False, GeneralResources.NotLoggedInText)
            End If

            ' Favourites are loaded on first use. A Nothing result and a False result both count
            ' as failure, and the False case passes on its own message and exception.
            If remoteConnection.Favourites Is Nothing Then
                Dim initFavouritesResult = Await remoteConnection.InitialiseFavouritesAsync()
                If initFavouritesResult Is Nothing Then
                    ___BRDebug.Append("InitialiseFavouritesAsync returned nothing", method)
                    Return New BooleanResult(False, PlayoutStringResources.FailedToInitialiseFavouritesErrorText)
                Else
                    If Not initFavouritesResult.Result Then
                        ___BRDebug.Append("InitialiseFavouritesAsync returned false: " & initFavouritesResult.ToString, method)
                        Return New BooleanResult(initFavouritesResult.FailMessage, initFavouritesResult.Exception)
                    End If
                End If
            End If

            ' The titles are validated only after favourites are loaded, so a blank title on a
            ' fresh connection still triggers initialisation first.
            If String.IsNullOrWhiteSpace(title) Then
                ___BRDebug.Append("Favourites Set Title was empty", method)
                Return New BooleanResult(False, PlayoutStringResources.FavouritesSetTitleNotSpecifiedText)
            End If

            If String.IsNullOrWhiteSpace(newTitle) Then
                ___BRDebug.Append("Favourites new Set Title was empty", method)
                Return New BooleanResult(False, PlayoutStringResources.FavouritesNewSetTitleNotSpecifiedText)
            End If

            Dim selectedSet As FavouritesSetListItem
            Dim favouritesModel = remoteConnection.Favourites
            ' The edit permission is checked before the lookup, so a user without rights gets a
            ' refusal even when no set has that title.
            Select Case setType
                Case DbCoreShared.FavouritesTypeEnum.Personal
                    If Not favouritesModel.CanEditPersonalSets Then
                        ___BRDebug.Append("not allowed to edit Personal Sets", method)
                        Return New BooleanResult(False, PlayoutStringResources.NotAllowedToEditPersonalSetsText)
                    End If
                    ' The first set whose title matches wins if titles repeat. If none matches,
                    ' selectedSet stays Nothing and is still passed to RenameSet below.
                    selectedSet = favouritesModel.PersonalSets.Items.FirstOrDefault(Function(p) p.Title = title)
                Case DbCoreShared.FavouritesTypeEnum.Shared
                    If Not favouritesModel.CanEditSharedSets Then
                        ___BRDebug.Append("not allowed to edit Shared Sets", method)
                        Return New BooleanResult(False, PlayoutStringResources.NotAllowedToEditSharedSetsText)
                    End If
                    selectedSet = favouritesModel.SharedSets.Items.FirstOrDefault(Function(p) p.Title = title)
                ' Any set type other than Personal or Shared is refused before any lookup.
                Case Else
                    ___BRDebug.Append("not allowed", method)
                    Return New BooleanResult(False, PlayoutStringResources.NotAllowedToEditThatSetTypeText)

            End Select

            ' The model's result, success or failure, is logged and returned unchanged to the
            ' client.
            Dim result = favouritesModel.RenameSet(selectedSet, newTitle)
            ___BRDebug.Append($"Rename result: '{result}'", method)
            Return result

        Catch ex As Exception
            ___BRDebug.ReportError(, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(ex)
        Finally
            ___BRDebug.ExitMethod(method)
        End Try

    End Function


#End Region


    ''' <summary>
    ''' Clears the stored content of a media item by id. Station-wide remote media editing is
    ''' checked first, then write permission on that item. Each refusal is written to the
    ''' connection's log at error level and returned with the media id in the message.
    ''' </summary>
    Public Async Function RemoveMediaItemContent(mediaId As Integer) As Task(Of BooleanResult) Implements GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr.RemoveMediaItemContent
        Dim method As DebugMode = ___BRDebug.EnterMethod()
        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            If Not remoteConnection.CanRemoteEditMedia Then
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.RejectedDeleteRemoveMediaEditingNotEnabledForStationText, mediaId), AppLogItemStruct.SourceTypeEnum.Scheduler, LoggingLevelEnum.Errors)
                Return New BooleanResult(False, DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
            End If
            If Not DbCoreShared.CanEditMediaItem(mediaId, remoteConnection.MyriadUser, True) Then
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.RejectedDeleteRemoveMediaNoWritePermissionsErrorText, mediaId), AppLogItemStruct.SourceTypeEnum.Scheduler, LoggingLevelEnum.Errors)
                Return New BooleanResult(False, String.Format(PlayoutStringResources.NoPermissionsToDeleteRemoveMediaIDValueText, mediaId))
            End If

            ' A Nothing result is logged as a failure but is still returned to the caller as it
            ' is.
            Dim result As BooleanResult = Await remoteConnection.MyriadDatabase.Media.RemoveItemContentAsync(mediaId)
            If result IsNot Nothing AndAlso result.Result Then
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.RemoveMediaItemContentValueText, mediaId), AppLogItemStruct.SourceTypeEnum.Scheduler)
            Else
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.RemoveMediaItemContentValueFailedText, mediaId), AppLogItemStruct.SourceTypeEnum.Scheduler)
            End If

            ' Replication clients have their last media replication date stamped with the current
            ' UTC time whether or not the removal succeeded. The ?. skips the stamp when the
            ' database or its settings are absent.
            If remoteConnection.IsReplicationClient Then
                remoteConnection.MyriadDatabase?.DatabaseSettings?.SetLastMediaReplicationDate(Date.UtcNow)
            End If
            ' The metric is recorded for every call that gets this far, including failed removals.
            _Metrics.TrackEvent("DeleteMediaItem")
            Return result
        Catch ex As Exception
            ___BRDebug.ReportError(, "couldn't find connection", ex)
            ' This returns False with the exception, while RenameFavouritesSet passes only the
            ' exception.
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod(method)
        End Try
    End Function

    ''' <summary>
    ''' Copies the selected attributes of one media item from the source station to each destination
    ''' station through a copier kept on the connection. A missing item or disabled remote editing
    ''' is logged and returned as a failure message.
    ''' </summary>
    Public Async Function CopyMediaItemAttributes(mediaItem As ValueItem, selectedAttributes As List(Of AttributeTypeInfo.AttributesTypeEnum), sourceStationId As Integer, destStationIds As List(Of Integer)) As Task(Of MediaItemAttributeCopier.CopyResult) Implements GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr.CopyMediaItemAttributes
        Dim method As DebugMode = ___BRDebug.EnterMethod()
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            If mediaItem Is Nothing Then
                remoteConnection.AddToLog(PlayoutStringResources.RejectedCopyMediaItemAttributesNoMediaItemWasSuppliedText, AppLogItemStruct.SourceTypeEnum.Scheduler, LoggingLevelEnum.Errors)
                Return New MediaItemAttributeCopier.CopyResult() With {.FailMessage = PlayoutStringResources.NoMediaItemWasSuppliedText}
            End If
            If Not remoteConnection.CanRemoteEditMedia Then
                remoteConnection.AddToLog(PlayoutStringResources.RejectedCopyMediaItemAttributesMediaEditingNotEnabledForStationText, AppLogItemStruct.SourceTypeEnum.Scheduler, LoggingLevelEnum.Errors)
                Return New MediaItemAttributeCopier.CopyResult() With {.FailMessage = DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText}
            End If
            ' The copier is created once per connection from its database and reused by later
            ' calls on the same connection.
            If remoteConnection.MediaItemAttributeCopier Is Nothing Then remoteConnection.MediaItemAttributeCopier = New MediaItemAttributeCopier(remoteConnection.MyriadDatabase)
            ' The destination ids are joined with ", ", so a list of 2 and 5 appears in the log as
            ' "2, 5".
            remoteConnection.AddToLog(String.Format(PlayoutStringResources.CopyingCategoryAttributesFromStationToStationsForMediaItemText, sourceStationId, String.Join(", ", destStationIds), mediaItem.Summary), AppLogItemStruct.SourceTypeEnum.Scheduler)
            Dim result = Await remoteConnection.MediaItemAttributeCopier.CopyMediaItemAttributesAsync(mediaItem, selectedAttributes, sourceStationId, destStationIds)
            ' The log message is chosen by whether any warnings came back. For example, 3 changed
            ' items with 1 warning uses the with-warnings text, filled with 3 and 1.
            If result.Warnings.Any Then
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.ValueItemsHadTheirAttributesCopiedToOtherStationsWithWarningsText, result.ChangedItems.Count, result.Warnings.Count), AppLogItemStruct.SourceTypeEnum.Scheduler)
            Else
                remoteConnection.AddToLog(String.Format(PlayoutStringResources.ValueItemsHadTheirAttributesCopiedToOtherStationsText, result.ChangedItems.Count), AppLogItemStruct.SourceTypeEnum.Scheduler)
            End If
            Return result
        Catch ex As Exception
            ___BRDebug.ReportError(, ex.Message, ex)
            ' The exception's own message is also used as the reported error text.
            Return New MediaItemAttributeCopier.CopyResult(ex)
        Finally
            ___BRDebug.ExitMethod(method)
        End Try
    End Function

End Class
