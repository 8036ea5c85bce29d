' Serves three SignalR hub calls that return directory permission data to a remote client: the
' application permissions list, one contact's permissions and one security group's permissions.
' Each call finds the caller's remote connection from the hub connection id and records its
' activity time. It then applies the same gate of station, feature, login and two directory
' permissions before awaiting the directory database. Every outcome (refused, not found or failed)
' comes back inside an ObjectResult rather than as a thrown exception, and entry and exit traces
' are written around each call.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.Common6
Imports GaldeLio.Directory6

' This is an extract from ConnectionSr which contains all members with respect to Directory
'
' Use Ctrl+M, P to Start Outlining
' Use Ctrl+M, O to Stop Outlining
' Use Ctrl+M, L to Toggle Outlining

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)
  Implements ISessionSr,
    IDatabaseSr,
    IConnectionSr, ILogSr, IStationSr, IDirectorySr, ISecuritySr, IScheduleSr, IMediaSr, ICredentialsSr,
    IFavouritesSr, IReportsSr, IAnalysisSr, IPlayoutManager, ITasksSr, IOcpSr, News.INewsSr, MyriadNewsDatabaseCore6.INewsSr6,
    IPlayHistorySr, IVoiceTracksSr, IImporterGroupsSr

#Region " Directory "

#Region " Contact Application Permissions "

  ''' <summary>
  ''' Reads the application permissions list.
  ''' </summary>
  Public Async Function ReadContactApplicationPermissionInfos() As Task(Of ObjectResult(Of List(Of ApplicationPermissionInfo))) Implements IDirectorySr.ReadContactApplicationPermissionInfos
    ' This entry trace pairs with the exit trace in the Finally block, so both are written on
    ' every path, including the early returns below.
    ___BRDebug.EnterMethod2(DebugMode.Server, "", "ReadContactApplicationPermissionInfos", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1228)
    Try
      ' The connection is looked up by the SignalR connection id of the current call. Anything
      ' this lookup or the checks below throw falls through to the outer Catch, which reports it
      ' with the could-not-find-connection text.
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ' Activity time is recorded before any check, so even a request that is refused below still
      ' counts as a message received on this connection.
      rc.UpdateMessageReceivedDate()

      ' A negative station id means no station is selected. This check runs first, so a caller
      ' with no station gets this message whatever its login state or permissions.
      If rc.StationId < 0 Then
        ___BRDebug.Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText, DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of List(Of ApplicationPermissionInfo))(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
      End If

      ' The station must have the remote directory management feature before login or user
      ' permissions are looked at.
      If Not rc.CanRemoteManageDirectory Then
        ___BRDebug.Append("Does not have Manage Directory feature", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of List(Of ApplicationPermissionInfo))(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
      End If

      ' The null-conditional operator makes a missing user and a user without directory
      ' permissions both read as Nothing here. That lets the permission checks below dereference
      ' MyriadUser.DirectoryPermissions without further guards.
      If rc.DirectoryDatabase Is Nothing OrElse rc.MyriadUser?.DirectoryPermissions Is Nothing Then
        ___BRDebug.Append("Not logged in", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of List(Of ApplicationPermissionInfo))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
      End If

      ' Both permissions are required, so a user holding only one is refused. The user-editing
      ' check comes first, so a user lacking both sees its message.
      If Not rc.MyriadUser.DirectoryPermissions.CanEditUsersAnywhere Then
        ___BRDebug.Append("Doesn't have CanEditUsersAnywhere permissions", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of List(Of ApplicationPermissionInfo))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
      End If
      If Not rc.MyriadUser.DirectoryPermissions.CanEditDirectorySettings Then
        ___BRDebug.Append("Doesn't have CanEditDirectorySettings permissions", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of List(Of ApplicationPermissionInfo))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToReadWriteSecurityGroupsNeedDirectorySettingsPermissionText)
      End If

      ' This inner Try turns database failures into a failed result without calling ReportError,
      ' so only the outer handler logs errors.
      Try
        ' The code will wait here on the asynchronous task until it is completed and will be non-blocking.
        Dim result = Await rc.DirectoryDatabase.ReadApplicationPermissionInfosAsync(True)
        ' A Nothing list from the directory gets its own fail message, kept separate from the
        ' exception result produced when the read throws.
        If result Is Nothing Then
          Return New ObjectResult(Of List(Of ApplicationPermissionInfo))() With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.PermissionsListCouldNotBeReadFromTheDirectoryText}
        End If

        Return New ObjectResult(Of List(Of ApplicationPermissionInfo))(result)
      Catch ex As Exception
        Return New ObjectResult(Of List(Of ApplicationPermissionInfo))(ex)
      End Try
    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New ObjectResult(Of List(Of ApplicationPermissionInfo))(ex)
    Finally
      ___BRDebug.ExitMethod2(DebugMode.Server, "", "ReadContactApplicationPermissionInfos", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1280)
    End Try
  End Function

  ''' <summary>
  ''' Reads a contacts permissions list.
  ''' Looks up the contact by reference.
  ''' </summary>
  ''' <param name="contactReference">The reference to the contact to look up.</param>
  Public Async Function ReadContactPermissions(contactReference As Integer) As Task(Of ObjectResult(Of PermissionsList)) Implements IDirectorySr.ReadContactPermissions
    ___BRDebug.EnterMethod2(DebugMode.Server, "", "ReadContactPermissions", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1285)
    ' This call follows the same order of trace, lookup, activity stamp and checks as the
    ' application permissions read; only the database work inside the inner Try differs.
    Try
      ' When this data is updated, tell Locum there has been some activity on it
      ' Check that credentials are being sent
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()

      If rc.StationId < 0 Then
        ___BRDebug.Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText, DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of PermissionsList)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
      End If

      If Not rc.CanRemoteManageDirectory Then
        ___BRDebug.Append("Does not have Manage Directory feature", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of PermissionsList)(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
      End If

      If rc.DirectoryDatabase Is Nothing OrElse rc.MyriadUser?.DirectoryPermissions Is Nothing Then
        ___BRDebug.Append("Not logged in", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of PermissionsList)(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
      End If

      If Not rc.MyriadUser.DirectoryPermissions.CanEditUsersAnywhere Then
        ___BRDebug.Append("Doesn't have CanEditUsersAnywhere permissions", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of PermissionsList)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
      End If
      If Not rc.MyriadUser.DirectoryPermissions.CanEditDirectorySettings Then
        ___BRDebug.Append("Doesn't have CanEditDirectorySettings permissions", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of PermissionsList)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToReadWriteSecurityGroupsNeedDirectorySettingsPermissionText)
      End If

      Try
        ' The code will wait here on the asynchronous task until it is completed and will be non-blocking.
        Dim contact = Await rc.DirectoryDatabase.ReadContactAsync(contactReference, True)
        ' A reference with no matching contact stops here, before any permissions are read, and
        ' returns the contact-not-found message.
        If contact Is Nothing Then
          Return New ObjectResult(Of PermissionsList)() With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ContactCouldNotBeFoundInTheDirectoryText}
        End If
        ' This call is given the contact just read, and its return value is not kept. The result
        ' is then taken from the contact's PermissionsCollection, so this await must finish before
        ' that property is read.
        Await rc.DirectoryDatabase.ReadPermissionsForContactAsync(contact, True)

        Return New ObjectResult(Of PermissionsList)(contact.PermissionsCollection)
      Catch ex As Exception
        Return New ObjectResult(Of PermissionsList)(ex)
      End Try
    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New ObjectResult(Of PermissionsList)(ex)
    Finally
      ___BRDebug.ExitMethod2(DebugMode.Server, "", "ReadContactPermissions", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1339)
    End Try
  End Function

#End Region ' Contact Application Permissions

#Region " Security Groups "

  ''' <summary>
  ''' Reads a security group's permissions.
  ''' </summary>
  ''' <param name="securityGroupReference">The reference of the group to read.</param>
  Public Async Function ReadSecurityGroupPermissions(securityGroupReference As Integer) As Task(Of ObjectResult(Of PermissionsList)) Implements IDirectorySr.ReadSecurityGroupPermissions
    ___BRDebug.EnterMethod2(DebugMode.Server, "", "ReadSecurityGroupPermissions", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1344)
    ' This call uses the same gate as the two contact reads, so reading a group's permissions also
    ' requires both user-editing and directory-settings rights on top of a selected station and
    ' the directory feature.
    Try
      ' When this data is updated, tell Locum there has been some activity on it
      ' Check that credentials are being sent
      Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      rc.UpdateMessageReceivedDate()

      If rc.StationId < 0 Then
        ___BRDebug.Append(MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText, DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of PermissionsList)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
      End If

      If Not rc.CanRemoteManageDirectory Then
        ___BRDebug.Append("Does not have Manage Directory feature", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of PermissionsList)(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteDirectoryManagementText)
      End If

      If rc.DirectoryDatabase Is Nothing OrElse rc.MyriadUser?.DirectoryPermissions Is Nothing Then
        ___BRDebug.Append("Not logged in", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of PermissionsList)(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
      End If

      If Not rc.MyriadUser.DirectoryPermissions.CanEditUsersAnywhere Then
        ___BRDebug.Append("Doesn't have CanEditUsersAnywhere permissions", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of PermissionsList)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveCorrectPermissionsToEditUsersRemotelyText)
      End If
      If Not rc.MyriadUser.DirectoryPermissions.CanEditDirectorySettings Then
        ___BRDebug.Append("Doesn't have CanEditDirectorySettings permissions", DebugMode.Server, DebugIndent.None)
        Return New ObjectResult(Of PermissionsList)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToReadWriteSecurityGroupsNeedDirectorySettingsPermissionText)
      End If

      Try
        ' The code will wait here on the asynchronous task until it is completed and will be non-blocking.
        Dim securityGroupPermissions = Await rc.DirectoryDatabase.ReadSecurityGroupPermissionsAsync(securityGroupReference, True)

        Return New ObjectResult(Of PermissionsList)(securityGroupPermissions)
      Catch ex As Exception
        ' An exception from the group read is returned here as a failed result. Because it is
        ' caught at this level, it never reaches the outer handler's error report.
        Return New ObjectResult(Of PermissionsList)(ex)
      End Try
    Catch ex As Exception
      ' Only exceptions raised outside the inner Try reach this point, such as those from the
      ' connection lookup, the activity stamp or the checks. They are reported first and then
      ' returned as a failed result.
      ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New ObjectResult(Of PermissionsList)(ex)
    Finally
      ' This runs after every return above, so the exit trace matches the entry trace even when
      ' the call is refused or fails.
      ___BRDebug.ExitMethod2(DebugMode.Server, "", "ReadSecurityGroupPermissions", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-Directory.vb", 1395)
    End Try
  End Function

#End Region ' Security Groups

#End Region ' Directory

End Class
