' Handles SignalR hub calls from remote clients that write news stories, read media packets as
' view models, and save media packet details. Each method first uses the caller's SignalR
' connection id to find its remote connection and records that a message arrived. It then checks
' login, station features and user permissions, and hands the work to the connection's news or
' media database. Any exception is caught and returned as a failed result rather than thrown to
' the client. Debug tracing logs entry to and exit from every method.
Imports Microsoft.Owin
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Collections
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.Packets
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.Exceptions
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports RetryPollyLib
Imports System.Collections.Concurrent
Imports GaldeLio.Localisation
Imports Newtonsoft.Json
Imports GaldeLio.MyriadRemote6.Core.Services

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr


#Region "News"

    ''' <summary>
    ''' writes a news story to the database
    ''' </summary>
    ''' <param name="story">the story to write</param>
    Public Async Function WriteNewsStory(story As Story) As Task(Of IntegerResult) Implements INewsSr.WriteNewsStory
        ___BRDebug.EnterMethod2(DebugMode.Remote, "Story" & story?.Reference & "", "WriteNewsStory", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 314)

        ' A null story is rejected before any connection lookup. This return sits outside the Try,
        ' so the Finally exit trace does not run, and the exit is traced by hand on the next line.
        If story Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Remote, "No Story", "WriteNewsStory", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 317)

            Return New IntegerResult(0, My.Resources.PlayoutStringResources.NoStorySuppliedText)
        End If

        'get the connection
        Try
            ' The connection is dereferenced without a null check. If no connection is found, the
            ' next line throws and the Catch turns that into a failed result.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            ' Equals on the nullable chain gives False when any link is Nothing, so a missing
            ' user, permission set or news section counts as lacking edit rights. This check runs
            ' before UpdateMessageReceivedDate, so a rejected call does not refresh the
            ' connection's received date.
            If Not Equals(connection.MyriadDatabase?.CurrentUser?.MyriadPermissions?.News?.CanEditStories, True) Then
                connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.EditedStoryValueRejectedNoEditPermissionText, story.Title), AppLogItemStruct.SourceTypeEnum.Unknown, RemoteLogging.LoggingLevelEnum.Warning)
                Return New IntegerResult(0, My.Resources.PlayoutStringResources.NoPermissionsToEditStoriesText)
            End If

            connection.UpdateMessageReceivedDate()

            ' The station-level news feature check comes after the user permission check, so a
            ' user without edit rights sees the permission message even on a station without the
            ' feature.
            If Not connection.CanRemoteAccessMyriadNews Then
                ___BRDebug.Append("Does not have Myriad News feature", DebugMode.Remote, DebugIndent.None)

                Return New IntegerResult(0, My.Resources.RESStringResources.StationNotEnabledForRemoteMyriadNewsAccessText)
            End If

            'see if we have a news database
            If connection.MyriadNewsDatabase Is Nothing Then
                Return New IntegerResult(0, My.Resources.PlayoutStringResources.NoNewsDatabaseOpenText)
            End If

            'write the story
            Dim r = Await connection.MyriadNewsDatabase.WriteStoryAsync(story, True)

            ' If r is Nothing, the lifted comparison gives Nothing and the If treats it as False.
            ' Only a positive result is logged or broadcast. Failed writes are still returned
            ' unchanged below.
            If r?.Result > 0 Then
                ' A positive reference marks an edit of an existing story, for example reference
                ' 42. A reference of zero or less marks a new story, which is only logged and not
                ' broadcast to other clients.
                If story.Reference > 0 Then
                    connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.EditedStoryValueText, story.Title), AppLogItemStruct.SourceTypeEnum.Unknown, RemoteLogging.LoggingLevelEnum.Information)
                    ' The callback is wrapped in an empty Catch so that a failure in the change
                    ' notification cannot turn a successful database write into an error result.
                    Try
                        Dim ss = New StoryInfo(story)
                        TriggerNewsCallback(ss.Reference, GaldeLio.MyriadDatabaseCore6.News.Enums.NewsItemTypeEnum.Story, ICallbackSr.NewsItemChangeTypeEnum.Updated, ss)
                    Catch ex As Exception
                    End Try
                Else
                    connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.AddedStoryValueText, story.Title), AppLogItemStruct.SourceTypeEnum.Unknown, RemoteLogging.LoggingLevelEnum.Information)
                End If
            End If

            Return r
        Catch ex As Exception
            ' Any exception lands here, including one from the database write. It is reported with
            ' the connection-lookup text either way.
            ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New IntegerResult(0, ex)
        Finally
            ' Runs on every exit from the Try, including the early permission and feature returns.
            ___BRDebug.ExitMethod2(DebugMode.Remote, "", "WriteNewsStory", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-News.vb", 368)
        End Try
    End Function

#End Region 'News

#Region "Media Packets"

    ''' <summary>
    ''' reads all the media packets as view models
    ''' </summary>
    Public Async Function ReadAllMediaPacketsViewModel(stationId As Integer, itemType As MediaItemTypes?, categoryNumber As Integer?, readPacketItems As Boolean) As Task(Of ObjectResult(Of List(Of MediaPacketViewModel))) Implements IMediaSr.ReadAllMediaPacketsViewModel
        ___BRDebug.EnterMethod2(DebugMode.Remote, "", "ReadAllMediaPacketsViewModel", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 3435)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' This result object is only used to carry the not-logged-in failure. Successful reads
            ' return the database's own result.
            Dim result = New ObjectResult(Of List(Of MediaPacketViewModel))

            ' A non-Nothing Log permission set is the login test. If the user or its permissions
            ' are missing, the chain gives Nothing and the call fails as not logged in.
            If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Remote, DebugIndent.None)
                result.FailMessage = My.Resources.GeneralResources.NotLoggedInText
                Return result
            End If

            ' A negative station id means the caller's own station. For example, -1 becomes
            ' connection.StationId, while 0 and positive ids pass through unchanged.
            If stationId < 0 Then
                stationId = connection.StationId
            End If

            ' The nullable item type and category number, and the flag for reading packet items,
            ' go through unchanged, so the database method decides what Nothing means for each.
            Return Await connection.MyriadDatabase.Media.ReadAllMediaPacketsViewModelAsync(stationId, itemType, categoryNumber, readPacketItems)
        Catch ex As Exception
            ' ReportError returns the message text that is put into the failed result alongside
            ' the exception.
            Dim message = ___BRDebug.ReportError(Nothing, "couldn't find the user connection to all read media packet information", ex, True, False)
            Return New ObjectResult(Of List(Of MediaPacketViewModel))(message, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Remote, "", "ReadAllMediaPacketsViewModel", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 3457)
        End Try
    End Function

    ''' <summary>
    ''' reads a media packet as a view model
    ''' </summary>
    ''' <param name="packetReference">the packet to read</param>
    Public Async Function ReadMediaPacketViewModel(packetReference As Integer) As Task(Of ObjectResult(Of MediaPacketViewModel)) Implements IMediaSr.ReadMediaPacketViewModel
        ___BRDebug.EnterMethod2(DebugMode.Remote, "", "ReadMediaPacketViewModel", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 3463)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim result = New ObjectResult(Of MediaPacketViewModel)

            If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Remote, DebugIndent.None)
                result.FailMessage = My.Resources.GeneralResources.NotLoggedInText
                Return result
            End If

            ' Unlike the list read, there is no station substitution here; only login is checked
            ' before the reference goes to the database.
            Return Await connection.MyriadDatabase.Media.ReadMediaPacketViewModelAsync(packetReference)
        Catch ex As Exception
            Dim message = ___BRDebug.ReportError(Nothing, "couldn't find the user connection to read a media packet's information", ex, True, False)
            Return New ObjectResult(Of MediaPacketViewModel)(message, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Remote, "", "ReadMediaPacketViewModel", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 3483)
        End Try
    End Function

    ''' <summary>
    ''' writes a media packet to the database
    ''' </summary>
    ''' <param name="packet">the packet to write</param>
    Public Async Function WriteMediaPacketInfo(packet As MediaPacketInfo) As Task(Of IntegerResult) Implements IMediaSr.WriteMediaPacketInfo
        ___BRDebug.EnterMethod2(DebugMode.Remote, "", "WriteMediaPacketInfo", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 3489)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            ' Checks run in order: login, then the station's schedule-management feature, then the
            ' user permission. The first one that fails decides the returned message.
            If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
                ___BRDebug.Append("Not logged in", DebugMode.Remote, DebugIndent.None)
                Return New IntegerResult With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
            End If

            If Not connection.CanRemoteManageSchedule Then
                ___BRDebug.Append("Does not have Manage Schedule feature", DebugMode.Remote, DebugIndent.None)
                Return New IntegerResult With {.FailMessage = My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
            End If

            ' MyriadUser and MyriadPermissions are dereferenced directly because passing the login
            ' check proves both are not Nothing.
            If Not connection.MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
                ___BRDebug.Append("Doesn't have CanSetMediaItemScheduling permissions", DebugMode.Remote, DebugIndent.None)
                Return New IntegerResult With {.FailMessage = My.Resources.PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingInfoCannotChangeTheDeckText}
            End If

            ' The write is logged at Warning level before it runs, so it is logged even if the
            ' database write then fails. A Nothing packet throws here and is returned through the
            ' Catch.
            connection.AddToLog(String.Format(My.Resources.PlayoutStringResources.WritingMediaPacket0Text, packet.PacketName), AppLogItemStruct.SourceTypeEnum.Unknown, RemoteLogging.LoggingLevelEnum.Warning)

            ' The database result, success or failure, is returned to the client unchanged.
            Return Await connection.MyriadDatabase.Media.WriteMediaPacketInfoAsync(packet)
        Catch ex As Exception
            Dim message = ___BRDebug.ReportError(Nothing, "couldn't find the user connection to write a media packet", ex, True, False)
            Return New IntegerResult(message, ex)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Remote, "", "WriteMediaPacketInfo", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Media.vb", 3524)
        End Try
    End Function

#End Region 'Media Packets

End Class
