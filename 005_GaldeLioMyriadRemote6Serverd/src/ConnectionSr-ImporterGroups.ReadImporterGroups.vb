' Exposes two SignalR hub calls that let a remote client read importer group records: one by
' reference, and one as a list for an optional location id. Each call looks up the caller's
' RemoteConnection from the SignalR connection id and refreshes its message-received date. It then
' runs the same four gates in order: station selected, station feature enabled, logged in, and
' database-settings permission. A failing gate returns an ObjectResult with no value and a
' message. Passing every gate logs the read and awaits the connection's ImporterGroupStorage.
' Storage errors are logged and returned inside the result, and any other exception is reported
' and returned the same way.
Imports System.Threading.Tasks
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)
  Implements IImporterGroupsSr


#Region "IImporterGroupsSR"

#Region "ImporterGroup"

  Public Async Function ReadImporterGroup(groupReference As Integer) As Task(Of ObjectResult(Of ImporterGroup)) Implements IImporterGroupsSr.ReadImporterGroup
    ' Paired with ExitMethod2 in the Finally block, so the trace exit is written on every return
    ' path, including early gate returns and exceptions.
    EnterMethod2(DebugMode.Remote, "", "ReadImporterGroup", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-ImporterGroups.vb", 76)
    Try
      ' If the lookup yields Nothing, the next member access throws and control lands in the outer
      ' Catch, which reports the couldn't-find-connection error.
      Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      connection.UpdateMessageReceivedDate()

      ' Only negative ids count as no station, so a StationId of 0 passes while -1 returns the
      ' no-station message.
      If connection.StationId < 0 Then
        Append(DatabaseResources.NoStationSelectedText, DebugMode.Remote, DebugIndent.None)
        Return New ObjectResult(Of ImporterGroup)(Nothing, DatabaseResources.NoStationSelectedText)
      End If

      If Not connection.CanRemoteManageImporterGroups Then
        Append("Does not have CanRemoteManageImporterGroups feature", DebugMode.Remote, DebugIndent.None)
        Return New ObjectResult(Of ImporterGroup)(Nothing, RESStringResources.StationNotEnabledForRemoteImporterGroupManagementText)
      End If

      ' The null-conditional also catches a missing MyriadUser, so past this check MyriadUser is
      ' non-Nothing for the permission test below.
      If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
        Append("Not logged in", DebugMode.Remote, DebugIndent.None)
        Return New ObjectResult(Of ImporterGroup)(Nothing, GeneralResources.NotLoggedInText)
      End If

      If Not connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
        Append("Doesn't have CanEditDatabaseSettings permissions", DebugMode.Remote, DebugIndent.None)
        Return New ObjectResult(Of ImporterGroup)(Nothing, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
      End If

      connection.AddToLog(String.Format(PlayoutStringResources.ReadingImporterGroupValueText, groupReference), AppLogItemStruct.SourceTypeEnum.RemoteDataChanging, LoggingLevelEnum.Normal)

      ' The inner Try keeps storage failures apart: they go to the connection's own log with the
      ' group reference, not to ReportError.
      Try
        Dim outObject As ImporterGroup = Await connection.MyriadDatabase.ImporterGroupStorage.ReadImporterGroupAsync(groupReference, True, True)

        Return New ObjectResult(Of ImporterGroup)(outObject)
      Catch ex As Exception
        connection.AddToLog(String.Format(PlayoutStringResources.FailedToReadImporterGroupValueText, groupReference, ex.ToString), AppLogItemStruct.SourceTypeEnum.RemoteDataChanging, LoggingLevelEnum.Normal)

        ' The exception travels back to the client inside the result instead of being rethrown.
        Return New ObjectResult(Of ImporterGroup)(ex)
      End Try
    Catch ex As Exception
      ' Reached for failures outside the storage read, such as the connection lookup or the gate
      ' checks.
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New ObjectResult(Of ImporterGroup)(ex)
    Finally
      ExitMethod2(DebugMode.Remote, "", "ReadImporterGroup", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-ImporterGroups.vb", 123)
    End Try
  End Function

  ''' <summary>
  ''' Uses the same gate sequence and error handling as ReadImporterGroup, and differs only in the
  ''' logged text and the storage call.
  ''' </summary>
  Public Async Function ReadImporterGroups(locationId As Integer?) As Task(Of ObjectResult(Of List(Of ImporterGroup))) Implements IImporterGroupsSr.ReadImporterGroups
    EnterMethod2(DebugMode.Remote, "", "ReadImporterGroups", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-ImporterGroups.vb", 128)
    Try
      Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      connection.UpdateMessageReceivedDate()

      If connection.StationId < 0 Then
        Append(DatabaseResources.NoStationSelectedText, DebugMode.Remote, DebugIndent.None)
        Return New ObjectResult(Of List(Of ImporterGroup))(Nothing, DatabaseResources.NoStationSelectedText)
      End If

      If Not connection.CanRemoteManageImporterGroups Then
        Append("Does not have CanRemoteManageImporterGroups feature", DebugMode.Remote, DebugIndent.None)
        Return New ObjectResult(Of List(Of ImporterGroup))(Nothing, RESStringResources.StationNotEnabledForRemoteImporterGroupManagementText)
      End If

      If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
        Append("Not logged in", DebugMode.Remote, DebugIndent.None)
        Return New ObjectResult(Of List(Of ImporterGroup))(Nothing, GeneralResources.NotLoggedInText)
      End If

      If Not connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
        Append("Doesn't have CanEditDatabaseSettings permissions", DebugMode.Remote, DebugIndent.None)
        Return New ObjectResult(Of List(Of ImporterGroup))(Nothing, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
      End If

      connection.AddToLog(PlayoutStringResources.ReadingImporterGroupsText, AppLogItemStruct.SourceTypeEnum.RemoteDataChanging, LoggingLevelEnum.Normal)

      Try
        ' locationId is passed through unchanged, including Nothing, and this method does no
        ' filtering of its own.
        Dim outObject As List(Of ImporterGroup) = Await connection.MyriadDatabase.ImporterGroupStorage.ReadImporterGroupsAsync(locationId, True)

        Return New ObjectResult(Of List(Of ImporterGroup))(outObject)
      Catch ex As Exception
        connection.AddToLog(String.Format(PlayoutStringResources.FailedToReadImporterGroupsValueText, ex.ToString), AppLogItemStruct.SourceTypeEnum.RemoteDataChanging, LoggingLevelEnum.Normal)

        Return New ObjectResult(Of List(Of ImporterGroup))(ex)
      End Try
    Catch ex As Exception
      ' The exception is returned in the result rather than propagating out of the hub call.
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New ObjectResult(Of List(Of ImporterGroup))(ex)
    Finally
      ExitMethod2(DebugMode.Remote, "", "ReadImporterGroups", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-ImporterGroups.vb", 175)
    End Try
  End Function

#End Region

#End Region

End Class
