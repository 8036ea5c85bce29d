' Four SignalR hub methods on the ConnectionSr class read media packet data for the calling
' client. Each one looks up the caller's session from the connection id and records that a message
' arrived. It then refuses callers without log permissions and hands the request to the session's
' media database, returning that result as it is. Exceptions, including a failed session lookup,
' are caught and turned into a failed result with the error text, rather than being thrown to the
' client.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Packets
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadPlayoutCore6.ResourceService
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)
  Implements IConnectionSr,
         IVoiceTracksSr,
         ILogSr,
         ISecuritySr,
         IScheduleSr,
         IMediaSr,
         IPlayHistorySr,
         IOcpSr,
         ISessionSr,
         INewsSr,
         IAnalysisSr,
         IDatabaseSr,
         IStationSr,
         IReportsSr,
         ICredentialsSr,
         IImporterGroupsSr,
         ITasksSr,
         IDirectorySr,
         IFavouritesSr,
         INewsSr6,
         IPlayoutManager

#Region "Dat 2.0 media-related"


  'These are routines used only in the RES 
  Public Async Function ReadMediaPacketsForItem(stationId As Integer, mediaId As Integer) As Task(Of ObjectResult(Of List(Of ReadMediaPacketsForItemResult))) Implements IMediaSr.ReadMediaPacketsForItem
    Try
      ' If the lookup fails or finds no session, the exception here or on the next line ends in
      ' the Catch below, which is why its message speaks of the user connection.
      Dim ri = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ' The session's last-message time is refreshed before the login check, so even rejected
      ' calls count as activity.
      ri.UpdateMessageReceivedDate()
      Dim res As New ObjectResult(Of List(Of ReadMediaPacketsForItemResult))
      ' The null-conditional chain treats a missing user, missing permissions or a missing Log
      ' entry alike as not logged in. Only FailMessage is set on the result returned.
      If ri.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
        Debug("Not logged in")
        res.FailMessage = Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources.NotLoggedInText
        Return res
      End If

      ' A negative station id, for example -1, means the session's own station, so a client can
      ' omit it. Zero and positive ids pass through unchanged.
      If stationId < 0 Then stationId = ri.StationId

      ' The database layer already returns an ObjectResult, so its success or failure reaches the
      ' client without being rewrapped.
      Return Await ri.MyriadDatabase.Media.ReadMediaPacketsForItemAsync(stationId, mediaId)

    Catch ex As Exception
      ' The result carries both the reported text and the exception, so the caller sees why the
      ' read failed.
      Dim s As String = ReportError("couldn't find the user connection to read media packets", ex)
      Return New ObjectResult(Of List(Of ReadMediaPacketsForItemResult))(s, ex)
    End Try
  End Function

  ''' <summary>
  ''' The nullable item type and category number are forwarded untouched, so a Nothing value is left
  ''' for the database layer to interpret.
  ''' </summary>
  Public Async Function ReadAllMediaPackets(stationId As Integer, itemType As MediaItemTypes?, categoryNumber As Integer?,
                                            readPacketItems As Boolean) As Task(Of ObjectResult(Of List(Of MediaPacket))) Implements IMediaSr.ReadAllMediaPackets
    Try
      Dim ri = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ri.UpdateMessageReceivedDate()
      Dim res As New ObjectResult(Of List(Of MediaPacket))
      If ri.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
        Debug("Not logged in")
        res.FailMessage = Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources.NotLoggedInText
        Return res
      End If

      ' The same station defaulting as in ReadMediaPacketsForItem applies here.
      If stationId < 0 Then stationId = ri.StationId

      Return Await ri.MyriadDatabase.Media.ReadAllMediaPacketsAsync(stationId, itemType, categoryNumber, readPacketItems)


    Catch ex As Exception
      Dim s As String = ReportError("couldn't find the user connection to read media packets", ex)
      Return New ObjectResult(Of List(Of MediaPacket))(s, ex)
    End Try
  End Function

  ''' <summary>
  ''' This read and ReadMediaPacket take only a packet reference, so no station defaulting is done.
  ''' </summary>
  Public Async Function ReadMediaPacketInfo(packetReference As Integer) As Task(Of ObjectResult(Of MediaPacketInfo)) Implements IMediaSr.ReadMediaPacketInfo
    Try
      Dim ri = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ri.UpdateMessageReceivedDate()
      Dim res As New ObjectResult(Of MediaPacketInfo)
      If ri.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
        Debug("Not logged in")
        res.FailMessage = Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources.NotLoggedInText
        Return res
      End If


      Return Await ri.MyriadDatabase.Media.ReadMediaPacketInfoAsync(packetReference)


    Catch ex As Exception
      Dim s As String = ReportError("couldn't find the user connection to read media packet information", ex)
      Return New ObjectResult(Of MediaPacketInfo)(s, ex)
    End Try
  End Function

  Public Async Function ReadMediaPacket(packetReference As Integer) As Task(Of ObjectResult(Of MediaPacket)) Implements IMediaSr.ReadMediaPacket
    Try
      Dim ri = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ri.UpdateMessageReceivedDate()
      Dim res As New ObjectResult(Of MediaPacket)
      If ri.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
        Debug("Not logged in")
        res.FailMessage = Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.GeneralResources.NotLoggedInText
        Return res
      End If

      Return Await ri.MyriadDatabase.Media.ReadMediaPacketAsync(packetReference)


    Catch ex As Exception
      Dim s As String = ReportError("couldn't find the user connection to read a media packet", ex)
      Return New ObjectResult(Of MediaPacket)(s, ex)
    End Try
  End Function
#End Region
End Class
