' Exposes artist and media-item database operations to remote clients as SignalR hub methods of
' the partial ConnectionSr class. Each method finds the calling client's session from the hub
' context's connection id through RemoteConnectionManager. It passes its arguments to the matching
' asynchronous call on that session's MyriadDatabase.Media and returns that result object
' unchanged. Any exception, from the session lookup or from the database call, is caught, reported
' and turned into a failed result that carries the exception, so clients get a result object
' instead of a hub error. Entry and exit tracing brackets every call.
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)
  Implements IVoiceTracksSr, IFavouritesSr, News.INewsSr, MyriadPlayoutCore6.ICredentialsSr, MyriadRemote6.Core.IDatabaseSr,
    MyriadNewsDatabaseCore6.INewsSr6, IOcpSr, IPlayHistorySr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, IReportsSr,
    IAnalysisSr, ISessionSr, MyriadPlayoutCore6.IStationSr, MyriadTasks.ITasksSr, IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr,
    IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr


#Region "Media"

  Public Async Function ReadItemsByItemTitle(itemTitleId As Integer) As Task(Of ObjectResult(Of MediaItems)) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadItemsByItemTitle
    BRDebug.EnterMethod($"")
    Try

      ' The session is looked up on every call from Context.ConnectionId rather than stored,
      ' because SignalR creates a hub instance per invocation. Awaiting inside the Try means a
      ' faulted database task is caught by the Catch below.
      Return Await RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True).MyriadDatabase.Media.ReadItemsByItemTitleAsync(itemTitleId)
    Catch ex As Exception
      BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      ' The failed result is built from the exception alone, so it carries no MediaItems.
      Return New ObjectResult(Of MediaItems)(ex)
    Finally
      ' Finally runs after the awaited call has finished or thrown, so the exit trace pairs with
      ' EnterMethod on both the normal and the error return.
      BRDebug.ExitMethod()
    End Try
  End Function

  Public Async Function ReadOrInsertArtist(artistName As String) As Task(Of IntegerResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadOrInsertArtist
    BRDebug.EnterMethod($"artistName: {artistName}")
    Try
      Return Await RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True).MyriadDatabase.Media.ReadOrInsertArtistNameAsync(artistName)
    Catch ex As Exception
      BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      ' On failure the artist id is 0 alongside the exception, so a caller seeing 0 must check the
      ' carried exception to tell an error apart from a returned id.
      Return New IntegerResult(0, ex)
    Finally
      BRDebug.ExitMethod()
    End Try
  End Function

  Public Async Function ReadAllArtists(isInUse As MediaFieldInUseEnum) As Task(Of ObjectResult(Of List(Of ArtistInfo))) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadAllArtists
    BRDebug.EnterMethod()
    Try
      Return Await RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True).MyriadDatabase.Media.ReadAllArtistsAsync(isInUse)
    Catch ex As Exception
      BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      Return New ObjectResult(Of List(Of ArtistInfo))(ex)
    Finally
      BRDebug.ExitMethod()
    End Try
  End Function

  Public Async Function ReadIsArtistInUse(artistId As Integer) As Task(Of BooleanResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.ReadIsArtistInUse
    BRDebug.EnterMethod($"ArtistId: {artistId}")
    Try
      Return Await RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True).MyriadDatabase.Media.ReadIsArtistInUseAsync(artistId)
    Catch ex As Exception
      BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      ' On failure the value is False, as in the other Boolean methods here, so only the exception
      ' distinguishes an error from an artist reported as not in use.
      Return New BooleanResult(False, ex)
    Finally
      BRDebug.ExitMethod()
    End Try
  End Function

  Public Async Function RenameArtist(info As ArtistInfo) As Task(Of BooleanResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.RenameArtist
    BRDebug.EnterMethod()
    Try
      Return Await RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True).MyriadDatabase.Media.RenameArtistAsync(info)
    Catch ex As Exception
      BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      Return New BooleanResult(False, ex)
    Finally
      BRDebug.ExitMethod()
    End Try
  End Function

  Public Async Function DeleteArtist(artistId As Integer, artistName As String) As Task(Of BooleanResult) Implements MyriadPlayoutCore6.Connections.RES.IMediaSr.DeleteArtist
    BRDebug.EnterMethod()
    Try
      ' Both artistId and artistName are forwarded as given, with no check at this level that they
      ' name the same artist.
      Return Await RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True).MyriadDatabase.Media.DeleteArtistAsync(artistId, artistName)
    Catch ex As Exception
      BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      Return New BooleanResult(False, ex)
    Finally
      BRDebug.ExitMethod()
    End Try
  End Function



#End Region

End Class
