' Server-side hub methods that a remote client calls over SignalR to edit artist groups, read and
' upload artist group collections, and add a media item to a deck. Each method first finds the
' caller's RemoteConnection from the SignalR connection id, then awaits the matching database
' operation on that connection's MyriadDatabase and passes its result object straight back.
' Collection reads and uploads go through a MyriadPublicData wrapper built per call, while group
' removal and deck changes call the Media layer directly. Errors come back to the client as failed
' result objects, so the client always gets a reply and never an exception.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6

Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6

Imports GaldeLio.MyriadPublicData.Core.Artists
Imports System.Threading.Tasks
Imports GaldeLio.MyriadMediaEngineCore6.RemoteOps
Imports Microsoft.AspNet.SignalR

Imports System.Linq


Partial Public Class ConnectionSr
  Inherits Hub(Of Core.ICallbackSr)

  Implements Core.IConnectionSr
  Implements IDatabaseSr
  Implements Core.IFavouritesSr
  Implements Core.News.INewsSr
  Implements MyriadNewsDatabaseCore6.INewsSr6
  Implements Core.IOcpSr
  Implements Core.IPlayHistorySr
  Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager
  Implements Core.IReportsSr
  Implements Core.IAnalysisSr
  Implements Core.ISessionSr
  Implements Core.ISecuritySr

  Implements IStationSr
  Implements ICredentialsSr
  Implements Core.MyriadTasks.ITasksSr

  Implements Core.IImporterGroupsSr

  Implements Core.IVoiceTracksSr

  Implements MyriadPlayoutCore6.Connections.RES.IDirectorySr
  Implements MyriadPlayoutCore6.Connections.RES.IMediaSr
  Implements MyriadPlayoutCore6.Connections.RES.ILogSr
  Implements MyriadPlayoutCore6.Connections.RES.IScheduleSr


#Region "OPTIONAL Shared Music Store support for Media Records"

#Region "Media Details - local UPDATEs"

#Region "One-by-one Add/Remove"

  ''' <summary>
  ''' Any exception in the Try, whether from the connection lookup or from the database call, is
  ''' reported with the same debug text and returned as a failed BooleanResult that carries the
  ''' exception.
  ''' </summary>
  Public Async Function RemoveArtistFromArtistGroup(artistGroupId As Integer, artistId As Integer, flags As MyriadMedia.WriteArtistGroupFlags) As Task(Of Common6.BooleanResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.RemoveArtistFromArtistGroup
    Try

      Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)

      Return Await conn.MyriadDatabase.Media.RemoveArtistFromArtistGroupAsync(artistGroupId, artistId, flags)

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True)
      Return New BooleanResult(False, ex)
    End Try
  End Function


  Public Async Function ReadAvailableArtistGroupCollections() As Task(Of ObjectResult(Of List(Of MPDArtistGroupCollectionInfo))) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadAvailableArtistGroupCollections
    Try

      Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)

      ' A new MyriadPublicData is built around this caller's database on each call, so nothing is
      ' shared between calls.
      Return Await New MyriadDatabaseCore6.MyriadPublicData(conn.MyriadDatabase).ReadAvailableArtistGroupCollectionsAsync()

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True)
      Return New ObjectResult(Of List(Of MPDArtistGroupCollectionInfo))(ex)
    End Try
  End Function

  Public Async Function ReadArtistGroupCollection(collectionId As Integer) As Task(Of ObjectResult(Of MPDArtistGroupCollection)) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadArtistGroupCollection
    Try

      Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)

      Return Await New MyriadDatabaseCore6.MyriadPublicData(conn.MyriadDatabase).ReadArtistGroupCollectionAsync(collectionId)

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True)
      Return New ObjectResult(Of MPDArtistGroupCollection)(ex)
    End Try
  End Function


  ''' <summary>
  ''' forceUpload is passed through unchanged to UploadArtistGroupsAsync, and that result becomes
  ''' the reply.
  ''' </summary>
  Public Async Function UploadArtistGroups(forceUpload As Boolean) As Task(Of Common6.BooleanResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.UploadArtistGroups
    Try

      Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)

      Return Await New MyriadDatabaseCore6.MyriadPublicData(conn.MyriadDatabase).UploadArtistGroupsAsync(forceUpload)

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True)
      Return New BooleanResult(ex)
    End Try
  End Function

#End Region


  ''' <summary>
  ''' Four guards run in order before any write: schedule management enabled, logged in, allowed to
  ''' edit this media item, and allowed to set scheduling. The first one that fails returns with a
  ''' localised FailMessage and a debug entry.
  ''' </summary>
  Public Async Function AddMediaItemToDeck(mediaId As Integer, actualStationId As Integer, newCategoryNumber As Integer, action As MyriadMedia.AddItemToDeckActionEnum, moveFromCategoryNumber As Integer) As Task(Of Common6.BooleanResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.AddMediaItemToDeck
    Try

      ' Unlike the artist group methods, this lookup does not pass True as the second argument,
      ' and the connection's message-received date is refreshed before any check runs.
      Dim conn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      conn.UpdateMessageReceivedDate()

      Dim ret As New Common6.BooleanResult
      Dim s As String

      If Not conn.CanRemoteManageSchedule Then
        s = "Does not have Manage Schedule feature"
        ___BRDebug.Append(s, DebugMode.Schedule)
        ret.FailMessage = Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText
        Return ret

      End If
      ' The null-conditional chain treats a missing user or missing permissions the same as a
      ' missing Log permission. This guard must stay ahead of the next two checks, which
      ' dereference MyriadUser and MyriadPermissions without null checks.
      If conn.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
        s = "Not logged in"
        ___BRDebug.Append(s, DebugMode.Schedule)
        ret.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText
        Return ret

      End If
      If Not MyriadDatabaseCore6.DbCoreShared.CanEditMediaItem(mediaId, conn.MyriadUser, True) Then
        s = "Doesn't have permission to edit media item "
        ___BRDebug.Append(s, DebugMode.Schedule)
        ret.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHavePermissionsToEditMediaItemSchedulingInfoCannotChangeCategoryText
        Return ret

      End If
      If Not conn.MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling Then
        s = "Doesn't have CanSetMediaItemScheduling permissions"
        ___BRDebug.Append(s, DebugMode.Schedule)
        ret.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditMediaItemSchedulingInfoCannotChangeTheDeckText
        Return ret

      End If
      ' The log entry is written only after every permission check has passed, just before the
      ' deck write.
      conn.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.WritingMediaDeckItemChangesText, AppLogItemStruct.SourceTypeEnum.Remote, Core.RemoteLogging.LoggingLevelEnum.Normal)

      ' ret is replaced by the database result, so the FailMessage paths above apply only to early
      ' returns.
      ret = Await conn.MyriadDatabase.Media.AddItemToDeckAsync(mediaId, actualStationId, newCategoryNumber, action, moveFromCategoryNumber)

      Return ret

    Catch ex As Exception
      ' Any failure here, including one inside AddItemToDeckAsync, is turned into a failed
      ' BooleanResult instead of being thrown to the SignalR client.
      ___BRDebug.ReportError(Nothing, "couldn't find the user connection to add an item to the Deck", ex, True)
      Return New BooleanResult(ex)
    End Try
  End Function


#End Region  ' media details local DB ops


#End Region  ' Optional Shared Music Store for Media tables


End Class
