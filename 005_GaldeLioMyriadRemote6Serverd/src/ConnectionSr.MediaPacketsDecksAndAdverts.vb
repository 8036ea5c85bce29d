' Exposes SignalR hub calls that delete media packets, clear a deck item's play count and read
' adverts, each against the caller's own remote connection. Every call first finds that connection
' from the hub context's connection id and stamps its last-message time. The two write calls then
' check, in order, that a user is logged in, that the station allows remote schedule management
' and that the user may set media item scheduling. Only after all three checks pass do they log
' the action and hand the work to the connection's database. The advert reads do no login or
' permission check. Every exception is caught and returned inside a result object rather than
' thrown to the client.
Imports GaldeLio.Common6.Extensions.System
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.Common6.DragDrop
Imports GaldeLio.Common6.Media
Imports GaldeLio.Common6
Imports System.Windows.Forms
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaStorage
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.Common6.Media.MediaHelper
Imports GaldeLio.Common6.Logging


Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

#Region "IMediaSr"


#Region "Media Packets"

    ''' <summary>
    ''' The packet reference is passed to the database unchanged, with no range check here.
    ''' </summary>
    Public Async Function DeleteMediaPacket(packetReference As Integer) As Task(Of BooleanResult) Implements IMediaSr.DeleteMediaPacket
        BRDebug.EnterMethod2(BRDebug.DebugMode.Remote, "")
        Try
            ' If this lookup yields Nothing, the next call throws and the Catch below reports it.
            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            RemoteConnection.UpdateMessageReceivedDate()

            ' The null-conditional chain treats a missing user, missing permissions or missing Log
            ' permissions as not logged in. Passing this check means MyriadUser and
            ' MyriadPermissions are non-null, so the later permission line can dereference them
            ' without guards.
            If RemoteConnection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                BRDebug.Append("Not logged in", BRDebug.DebugMode.Remote, BRDebug.DebugIndent.None)
                Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
            ElseIf Not RemoteConnection.CanRemoteManageSchedule Then
                BRDebug.Append("Does not have Manage Schedule feature", BRDebug.DebugMode.Remote, BRDebug.DebugIndent.None)
                Return New BooleanResult With {.FailMessage = Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
            ElseIf Not RemoteConnection.MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
                ' This check comes last, after login and station feature, so the first failing
                ' reason is the one reported.
                BRDebug.Append("Doesn't have CanSetMediaItemScheduling permissions", BRDebug.DebugMode.Remote, BRDebug.DebugIndent.None)
                Return New BooleanResult With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingInfoCannotChangeTheDeckText}
            End If


            ' The action is logged only after every check passes and before the delete runs, so an
            ' entry appears even if the delete then fails.
            RemoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DeletingMediaPacket0Text, packetReference), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

            ' The database's own BooleanResult passes straight back to the client, success or
            ' failure.
            Return Await RemoteConnection.MyriadDatabase.Media.DeleteMediaPacketAsync(packetReference)

        Catch ex As Exception
            Dim Msg = BRDebug.ReportError(Nothing, "couldn't find the user connection to delete a media packet", ex, True, False)
            ' The result carries both the reported message and the exception.
            Return New BooleanResult(Msg, ex)

        Finally
            ' Finally runs on every return path, including the early permission failures, so each
            ' EnterMethod2 is always paired with an ExitMethod2.
            BRDebug.ExitMethod2(BRDebug.DebugMode.Remote, "")
        End Try

    End Function


    ''' <summary>
    ''' clears all the play details recorded for a certain deck item - can only be called by a logged in Myriad User
    ''' </summary>
    ''' <param name="stationId">the station to clear the play details for - below 0 = the connection's station</param>
    ''' <param name="mediaId">the appropriate mediaID</param>
    ''' <param name="categoryNumber">the category where the deck item has been played (ie advert = 4)</param>
    ''' <returns>success or not</returns>
    ''' <remarks></remarks>
    Public Async Function ClearDeckItemPlayCount(stationId As Integer, mediaId As Integer, categoryNumber As Integer) As Task(Of BooleanResult) Implements IMediaSr.ClearDeckItemPlayCount
        BRDebug.EnterMethod2(BRDebug.DebugMode.Remote, "")
        Try
            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            RemoteConnection.UpdateMessageReceivedDate()

            If RemoteConnection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                BRDebug.Append("Not logged in", BRDebug.DebugMode.Remote, BRDebug.DebugIndent.None)
                Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
            ElseIf Not RemoteConnection.CanRemoteManageSchedule Then
                BRDebug.Append("Does not have Manage Schedule feature", BRDebug.DebugMode.Remote, BRDebug.DebugIndent.None)
                Return New BooleanResult With {.FailMessage = Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
            Else
                ' A negative station id is replaced by the connection's station, so -1 on a
                ' connection for station 3 clears play details for station 3. This happens before
                ' the log line, so the log shows the resolved id.
                If stationId < 0 Then stationId = RemoteConnection.StationId
                ' Reaching this branch means the login check passed, so MyriadUser and
                ' MyriadPermissions are non-null here.
                If Not RemoteConnection.MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
                    BRDebug.Append("Doesn't have CanSetMediaItemScheduling permissions", BRDebug.DebugMode.Remote, BRDebug.DebugIndent.None)
                    Return New BooleanResult With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingInfoCannotChangeTheDeckText}
                End If
            End If

            ' The format arguments are the media id, category and resolved station, in that order.
            RemoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ClearingPlayCountForItemInCategoryForStationText, mediaId, categoryNumber, stationId), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

            Return Await RemoteConnection.MyriadDatabase.Media.ClearDeckItemPlayCountAsync(stationId, mediaId, categoryNumber)

        Catch ex As Exception
            Dim Msg = BRDebug.ReportError(Nothing, "couldn't find the user connection to clear a deck item's play count", ex, True, False)
            Return New BooleanResult(Msg, ex)

        Finally
            BRDebug.ExitMethod2(BRDebug.DebugMode.Remote, "")
        End Try

    End Function

#End Region


#Region "Media Advert Items"


    ''' <summary>
    ''' returns the advert associated with the given mediaID and stationID - can be logged in or not
    ''' if stationId = -1 then all stations are read
    ''' </summary>
    ''' <param name="mediaId">the mediaID to read - cannot be null</param>
    ''' <param name="stationId">the stationID to search under - -1 = all stations</param>
    ''' <param name="readMediaItem">if true, the associated media item is read and attached to the returned advert</param>
    ''' <returns>advert or error</returns>
    ''' <remarks></remarks>
    Public Async Function ReadAdvert(mediaId As Integer, stationId As Integer?, readMediaItem As Boolean) As Task(Of ObjectResult(Of Adverts.Advert)) Implements IMediaSr.ReadAdvert
        ' The media id is written to the debug trace on entry so a failing read can be matched to
        ' its request.
        BRDebug.EnterMethod2(BRDebug.DebugMode.Media, "mediaId:" & mediaId)
        Try
            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            RemoteConnection.UpdateMessageReceivedDate()

            ' The nullable station id is passed through as given. No substitution from the
            ' connection's station happens here, unlike ClearDeckItemPlayCount.
            Dim returnValue = Await RemoteConnection.MyriadDatabase.AdvertsStorage.ReadAdvertAsync(mediaId, stationId, readMediaItem, True)

            ' The If guard avoids calling ToString on a Nothing result.
            BRDebug.Append2(BRDebug.DebugMode.Media, $"Result: {If(returnValue Is Nothing, "nothing", returnValue.ToString)}")

            ' A Nothing advert is wrapped as it is; this method adds no not-found failure.
            Return New ObjectResult(Of Adverts.Advert)(returnValue)


        Catch ex As Exception
            BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' Only the exception is wrapped here. The message returned by ReportError is not kept,
            ' unlike in the Boolean-result methods above.
            Return New ObjectResult(Of Adverts.Advert)(ex)

        Finally
            BRDebug.ExitMethod2(BRDebug.DebugMode.Media, "")
        End Try

    End Function


    ''' <summary>
    ''' returns a list of adverts
    ''' if stationId = -1 then all stations are read
    ''' </summary>
    ''' <param name="params">the read params</param>
    '''  <returns>the media object or error</returns>
    ''' <remarks></remarks>
    Public Async Function ReadAdverts(params As MyriadDatabaseCore6.Adverts.ReadAdvertsParams) As Task(Of ObjectResult(Of List(Of Adverts.Advert))) Implements IMediaSr.ReadAdverts
        BRDebug.EnterMethod2(BRDebug.DebugMode.Media, "")
        Try
            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            RemoteConnection.UpdateMessageReceivedDate()

            ' The params object goes to storage unchanged, with no station resolution or
            ' validation in this method.
            Dim returnValue = Await RemoteConnection.MyriadDatabase.AdvertsStorage.ReadAdvertsAsync(params, True)

            ' The If guard avoids calling ToString on a Nothing list.
            BRDebug.Append2(BRDebug.DebugMode.Media, $"Result: {If(returnValue Is Nothing, "nothing", returnValue.ToString)}")

            Return New ObjectResult(Of List(Of Adverts.Advert))(returnValue)


        Catch ex As Exception
            BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            ' As in ReadAdvert, the exception itself becomes the failure result sent to the
            ' client.
            Return New ObjectResult(Of List(Of Adverts.Advert))(ex)

        Finally
            ' Runs whether the read returned or failed, closing the trace section opened on entry.
            BRDebug.ExitMethod2(BRDebug.DebugMode.Media, "")
        End Try

    End Function


#End Region

#End Region

End Class
