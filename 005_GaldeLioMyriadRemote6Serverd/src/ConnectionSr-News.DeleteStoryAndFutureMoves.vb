Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Enums
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News

Imports MA = GaldeLio.MyriadDatabaseCore6.MyriadMedia.MediaItem.Attributes
Imports Defs = GaldeLio.Common6.SharedDefs

''' <summary>
''' Provides methods to the client for interacting with news items
''' </summary>
Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements INewsSr, IMediaSr

    ''' <summary>
    ''' Deletes story from database.
    ''' </summary>
    ''' <param name="reference">Reference of story</param>
    ''' <returns>TRUE if story deleted</returns>
    Public Async Function DeleteNewsStory(reference As Integer) As Task(Of BooleanResult) Implements INewsSr.DeleteNewsStory
        Dim doResult As BooleanResult

        ___BRDebug.EnterMethod2(DebugMode.Advanced, String.Format("reference: {0}", reference))
        Try
            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            'check permissions
            If Object.Equals(rc.MyriadDatabase?.CurrentUser?.MyriadPermissions?.News?.CanEditStories, True) = False Then
                ' The permission check runs before UpdateMessageReceivedDate, so a rejected delete
                ' does not refresh the received date. Any Nothing in the permission chain counts
                ' as no permission.
                rc.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DeleteStoryValueRejectedNoEditPermissionText, reference), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Warning)
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditStoriesText)
            End If

            rc.UpdateMessageReceivedDate()

            If rc.CanRemoteAccessMyriadNews = False Then
                Dim retVal1 As String = "Does not have Myriad News feature"
                ___BRDebug.Append(retVal1, DebugMode.Advanced)
                Return New BooleanResult(False, MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            ' Checked after the feature check, so a station without the feature always gets the
            ' feature message, even when no news database is open.
            If rc.MyriadNewsDatabase Is Nothing Then
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            ' Logged before the delete, so attempts that fail in the database still appear in the
            ' log.
            rc.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DeletingStoryReferenceValueText, reference), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)


            doResult = Await rc.MyriadNewsDatabase.DeleteStoryAsync(reference)
            ' Result is read through ?., so a Nothing result from DeleteStoryAsync counts as a
            ' failure and no callback is sent.
            If (doResult?.Result) Then
                Try
                    ' The story is already deleted at this point, so a failing callback is
                    ' swallowed and the delete result is still returned.
                    TriggerNewsCallback(reference, NewsItemTypeEnum.Story, ICallbackSr.NewsItemChangeTypeEnum.Deleted, Nothing)
                Catch ex As Exception

                End Try
            End If

            Return doResult
        Catch ex As Exception
            ' Every exception lands here, including a connection that could not be found, and is
            ' returned to the client as a failed result instead of being thrown.
            ___BRDebug.ReportError(Message:=MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex:=ex)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Advanced)
        End Try

    End Function

#Region "Media"

    ''' <summary>
    ''' Reads a future scheduled move. This is a schedule change which is effective for the muckheap at some date in the future, e.g. to remove a media item
    ''' from the muckheap on a certain date if the Muckheap scheduler is running.
    ''' </summary>
    ''' <param name="reference">Reference of the move</param>
    Public Async Function ReadMediaItemFutureMove(reference As Integer) As Task(Of ObjectResult(Of MyriadDatabaseCore6.FutureMoves.MediaItemFutureMove)) Implements IMediaSr.ReadMediaItemFutureMove
        ___BRDebug.EnterMethod2(DebugMode.Advanced)
        Try
            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            ' rc is used here without ?., so a missing connection throws at this point and reaches
            ' the Catch.
            rc.UpdateMessageReceivedDate()

            ' A connection only counts as logged in when its user has a Log permissions object.
            If rc?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Dim retVal1 As String = "Not logged in"
                ___BRDebug.Append(retVal1, DebugMode.Advanced)
                Return New ObjectResult(Of MyriadDatabaseCore6.FutureMoves.MediaItemFutureMove) With {
                        .FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
            End If

            ' The database result, success or failure, is passed straight back to the client.
            Return Await rc.MyriadDatabase.Media.ReadMediaItemFutureMoveAsync(reference)
        Catch ex As Exception
            ___BRDebug.ReportError(Message:="couldn't find connection", ex:=ex)
            Return New ObjectResult(Of MyriadDatabaseCore6.FutureMoves.MediaItemFutureMove)(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Advanced)
        End Try
    End Function

    ''' <summary>
    ''' Reads all future scheduled moves for a media item, including source and destination information. 
    ''' This is a schedule change which is effective for the muck heap at some date in the future, e.g. to remove a media item
    ''' from the muck heap on a certain date if the muck heap scheduler is running.
    ''' </summary>
    ''' <param name="mediaItemType">Media Item Type</param>
    Public Async Function ReadMediaItemFutureMoveInfo(mediaId As Integer, mediaItemType As MyriadCore6.MediaItemTypes, attributesStationId As Integer?) As Task(Of GaldeLio.MyriadDatabaseCore6.MyriadMedia.MediaItemFutureMoveInfoResult) Implements IMediaSr.ReadMediaItemFutureMoveInfo
        ___BRDebug.EnterMethod2(DebugMode.Advanced)
        Try
            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            rc.UpdateMessageReceivedDate()

            If rc?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Dim retVal1 As String = "Not logged in"
                ___BRDebug.Append(retVal1, DebugMode.Advanced)
                ' This result type carries the not-logged-in text as an exception rather than as a
                ' FailMessage.
                Return New MyriadDatabaseCore6.MyriadMedia.MediaItemFutureMoveInfoResult(New Exception(Localisation.My.Resources.GeneralResources.NotLoggedInText))
            End If

            ' Station filtering is left to the database call; attributesStationId may be Nothing.
            Return Await rc.MyriadDatabase.Media.ReadMediaItemFutureMovesViewModelsAsync(mediaId, mediaItemType, attributesStationId)
        Catch ex As Exception
            ___BRDebug.ReportError(Message:="couldn't find connection", ex:=ex)
            Return New MyriadDatabaseCore6.MyriadMedia.MediaItemFutureMoveInfoResult(ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Advanced)
        End Try
    End Function

    ''' <summary>
    ''' Writes future scheduled move. This is a schedule change which is effective for the muckheap at some date in the future, e.g. to remove a media item
    ''' from the muckheap on a certain date if the Muckheap scheduler is running.
    ''' </summary>
    ''' <param name="futureMove">The item to write</param>
    ''' <returns>True if updated</returns>
    Public Async Function WriteMediaItemFutureMove(futureMove As MyriadDatabaseCore6.FutureMoves.MediaItemFutureMove) As Task(Of BooleanResult) Implements IMediaSr.WriteMediaItemFutureMove
        ___BRDebug.EnterMethod2(DebugMode.Advanced)
        Try
            Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)

            rc.UpdateMessageReceivedDate()

            ' Checks run from broad to narrow: login, station feature, user scheduling permission,
            ' then rights on this media item. Each one returns its own message.
            If rc?.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                Dim retVal As String = "Not logged in"
                ___BRDebug.Append(retVal, DebugMode.Advanced)
                Return New BooleanResult With {
                        .FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
            End If
            If Not rc.CanRemoteManageSchedule Then
                Dim retVal1 As String = "Does not have Manage Schedule feature"
                ___BRDebug.Append(retVal1, DebugMode.Advanced)
                Return New BooleanResult With {
                        .FailMessage = MyriadRemote6.Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
            End If

            If Not rc.MyriadUser?.MyriadPermissions?.General?.CanSetMediaItemScheduling Then
                Dim retVal2 As String = "Doesn't have CanSetMediaItemScheduling permissions"
                ___BRDebug.Append(retVal2, DebugMode.Advanced)
                Return New BooleanResult With {
                    .FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.YouDontHaveCorrectPermissionsToEditMediaItemsSchedulingInformationSoCannotSetFutureMovesText}
            End If

            ' This needs futureMove; a Nothing argument throws here and is reported by the Catch.
            If DbCoreShared.CanEditMediaItem(futureMove.MediaId, rc.MyriadUser, True) = False Then
                Dim retVal2 As String = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.RejectedWriteFutureMoveForMedia0UserDoesNotHavePermissionsToWriteToThisItemText, futureMove.MediaId)
                ' Only this rejection is written to the connection log; the earlier ones only go
                ' to debug output.
                rc.AddToLog(retVal2, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Warning)
                Return New BooleanResult With {.FailMessage = String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToSaveTheMediaItemValueText, futureMove.MediaId)}
            End If

            ' Logged only after every check has passed, just before the write.
            rc.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.WriteFutureMoveForMediaItemText, futureMove.MediaId), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)


            Return Await rc.MyriadDatabase.Media.WriteMediaItemFutureMoveAsync(futureMove, True)
        Catch ex As Exception
            ' The text returned by ReportError becomes the fail message sent to the client.
            Return New BooleanResult(___BRDebug.ReportError(Message:="couldn't find connection", ex:=ex), ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Advanced)
        End Try
    End Function

#End Region

End Class
