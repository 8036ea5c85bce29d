' Remote clients read and change artist external info and artist groups through these SignalR hub
' methods. Each method looks up the caller's remote connection from the hub's connection id,
' awaits the matching asynchronous call on that connection's media database, and returns that
' result object unchanged. Any exception from the lookup or the database call is caught and turned
' into a failed result carrying the exception, so the client gets a result object rather than a
' hub error. DebugMode enter and exit calls bracket each method, and the exit runs in Finally on
' both paths.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6.Common
Imports GaldeLio.MyriadNewsDatabaseCore6.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.WebStories
Imports GaldeLio.MyriadMediaEngineCore6.Directory
Imports GaldeLio.MyriadMediaEngineCore6.Files
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json
Imports SortPredicate = GaldeLio.MyriadMediaEngineCore6.MediaSearchPredicate

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr, IConnectionSr, IDirectorySr, IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr
#Region "Artist External Info"
    ''' <summary>
    ''' Returns the external info entries stored for one artist, passing Nothing as the second
    ''' argument of the database read.
    ''' </summary>
    Public Async Function ReadArtistExternalInfo(artistId As Integer) As Task(Of ObjectResult(Of List(Of ArtistExternalInfo))) Implements IMediaSr.ReadArtistExternalInfo
        DebugMode.EnterMethod()
        Try
            ' Resolving by Context.ConnectionId ties the call to the database of the client that
            ' invoked it, not to any shared connection.
            Dim c = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Return Await c.MyriadDatabase.Media.ReadArtistExternalInfoAsync(artistId, Nothing)
        Catch ex As Exception
            ' Despite the log text, this handler catches every exception; the result carries only
            ' the exception and no list.
            _Debug("couldn't find connection", ex)
            Return New ObjectResult(Of List(Of ArtistExternalInfo))(ex)
        Finally
            DebugMode.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Writes one piece of external info of the given type for an artist and relays the database's
    ''' success flag.
    ''' </summary>
    Public Async Function WriteArtistExternalInfo(artistId As Integer, infoType As ArtistExternalInfo.ExternalInfoTypesEnum, info As String) As Task(Of BooleanResult) Implements IMediaSr.WriteArtistExternalInfo
        DebugMode.EnterMethod()
        Try
            Dim c = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Return Await c.MyriadDatabase.Media.WriteArtistExternalInfoAsync(artistId, infoType, info)
        Catch ex As Exception
            ' Unlike the other handlers, this one passes the value returned by _Debug into the
            ' BooleanResult along with the exception.
            Dim er = _Debug("couldn't find connection", ex)
            Return New BooleanResult(er, ex)
        Finally
            DebugMode.ExitMethod()
        End Try
    End Function
#End Region

#Region "Artist Groups"
    ''' <summary>
    ''' Both flags go straight to the database read, which decides whether deleted groups and their
    ''' members are included.
    ''' </summary>
    Public Async Function ReadAllArtistGroups(includeDeleted As Boolean, readMembers As Boolean) As Task(Of ObjectResult(Of List(Of ArtistGroupInfo))) Implements IMediaSr.ReadAllArtistGroups
        DebugMode.EnterMethod()
        Try
            Dim c = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Return Await c.MyriadDatabase.Media.ReadAllArtistGroupsAsync(includeDeleted, readMembers)
        Catch ex As Exception
            _Debug("couldn't find connection", ex)
            Return New ObjectResult(Of List(Of ArtistGroupInfo))(ex)
        Finally
            DebugMode.ExitMethod()
        End Try
    End Function

    Public Async Function WriteArtistGroup(info As ArtistGroupInfo, flags As MyriadMedia.WriteArtistGroupFlags) As Task(Of IntegerResult) Implements IMediaSr.WriteArtistGroup
        DebugMode.EnterMethod()
        Try
            Dim c = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Return Await c.MyriadDatabase.Media.WriteArtistGroupAsync(info, flags)
        Catch ex As Exception
            _Debug("couldn't find connection", ex)
            ' A failed write comes back as the integer 0 together with the exception.
            Return New IntegerResult(0, ex)
        Finally
            DebugMode.ExitMethod()
        End Try
    End Function

    Public Async Function DeleteArtistGroup(artistGroupId As Integer) As Task(Of BooleanResult) Implements IMediaSr.DeleteArtistGroup
        DebugMode.EnterMethod()
        Try
            Dim c = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId, True)
            Return Await c.MyriadDatabase.Media.DeleteArtistGroupAsync(artistGroupId)
        Catch ex As Exception
            _Debug("couldn't find connection", ex)
            ' A failed delete reports False together with the exception.
            Return New BooleanResult(False, ex)
        Finally
            DebugMode.ExitMethod()
        End Try
    End Function
#End Region

End Class
