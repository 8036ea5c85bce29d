' Partial SignalR hub class for remote clients, with the methods that return location records from
' the station database open on the caller's connection. Both methods find the connection by the
' hub connection id, refresh its message received date and read location infos in silent mode.
' They differ only in which software types they filter on. A missing database or a Nothing result
' from the read becomes a failed ObjectResult with a null list and a message, and exceptions are
' reported and wrapped in the result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Soundcards
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks.TaskListViewModels
Imports Microsoft.AspNet.SignalR.Hubs
Partial Public Class ConnectionSr
Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, IReportsSr, IAnalysisSr,
              ISessionSr, IStationSr, ITasksSr, IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr

''' <summary>
''' Uses a fixed filter of the Default and MyriadRes software types, so callers get playout
''' locations without choosing types themselves.
''' </summary>
Public Async Function ReadPlayoutLocations() As Task(Of ObjectResult(Of List(Of LocationInfo))) Implements IPlayoutManager.ReadPlayoutLocations
#If DEBUG Then
  Debug.EnterMethod(DebugMode.All)
#End If
  Try
    Try
      With RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
        .UpdateMessageReceivedDate()
        ' A connection with no open station database gets a null list and a message instead of a
        ' call into the database.
        If .MyriadDatabase Is Nothing Then Return New ObjectResult(Of List(Of LocationInfo))(CType(Nothing, List(Of LocationInfo)), My.Resources.RESStringResources.NoOpenStationDatabaseText)
        Dim locations = Await .MyriadDatabase.ReadLocationInfosAsync(New MyriadDatabase.ReadLocationParams With {.SilentMode = True, .SoftwareTypes = New List(Of LocationInfo.SoftwareTypeEnum) From {LocationInfo.SoftwareTypeEnum.Default, LocationInfo.SoftwareTypeEnum.MyriadRes}})
        If locations Is Nothing Then Return New ObjectResult(Of List(Of LocationInfo))(CType(Nothing, List(Of LocationInfo)), PlayoutStringResources.LocationsCouldNotBeReadFromTheDatabaseText)

        Return New ObjectResult(Of List(Of LocationInfo))(locations)
      End With
    Catch ex As Exception
      ' The exception is reported and handed back inside the ObjectResult, so the client receives
      ' a failed result rather than a hub error.
      Report(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New ObjectResult(Of List(Of LocationInfo))(ex)
    End Try
  Finally
#If DEBUG Then
    Debug.ExitMethod(DebugMode.All)
#End If
  End Try
End Function

''' <summary>
''' Passes the caller's softwareTypes list straight into the read parameters, so the filter is
''' whatever the client sends.
''' </summary>
Public Async Function ReadLocations(softwareTypes As List(Of LocationInfo.SoftwareTypeEnum)) As Task(Of ObjectResult(Of List(Of LocationInfo))) Implements IPlayoutManager.ReadLocations
#If DEBUG Then
  Debug.EnterMethod(DebugMode.All)
#End If
  Try
    Try
      With RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
        .UpdateMessageReceivedDate()
        If .MyriadDatabase Is Nothing Then Return New ObjectResult(Of List(Of LocationInfo))(CType(Nothing, List(Of LocationInfo)), My.Resources.RESStringResources.NoOpenStationDatabaseText)
        Dim locations = Await .MyriadDatabase.ReadLocationInfosAsync(New MyriadDatabase.ReadLocationParams With {.SilentMode = True, .SoftwareTypes = softwareTypes})
        If locations Is Nothing Then Return New ObjectResult(Of List(Of LocationInfo))(CType(Nothing, List(Of LocationInfo)), PlayoutStringResources.LocationsCouldNotBeReadFromTheDatabaseText)

        Return New ObjectResult(Of List(Of LocationInfo))(locations)
      End With
    Catch ex As Exception
      Report(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New ObjectResult(Of List(Of LocationInfo))(ex)
    End Try
  Finally
#If DEBUG Then
    Debug.ExitMethod(DebugMode.All)
#End If
  End Try
End Function
End Class
