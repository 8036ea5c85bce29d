' Reads importer group summaries and writes a single importer group for a remote client. Each call
' finds the caller's connection from the SignalR connection id and marks it active. It then checks
' the station, whether the station allows remote importer group management, the login and the
' database-settings permission, and returns a failed result carrying a message at the first check
' that fails. Calls that pass these checks are logged and handed to the database's importer group
' storage. Exceptions come back to the client inside the result object rather than being thrown.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups
Imports GaldeLio.MyriadDatabaseCore6.ImporterGroups.Storage
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR

Partial Class ConnectionSr
  Inherits Hub(Of ICallbackSr)

  ''' <summary>
  ''' locationId goes to storage unchanged, and the storage result is returned as is.
  ''' </summary>
  Public Async Function ReadImporterGroupInfos(locationId As Integer?) As Threading.Tasks.Task(Of ObjectResult(Of List(Of ImporterGroupInfo))) Implements IImporterGroupsSr.ReadImporterGroupInfos

    Try

      Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      conn.UpdateMessageReceivedDate()

      If conn.StationId < 0 Then
        Return New ObjectResult(Of List(Of ImporterGroupInfo))(Nothing, DatabaseResources.NoStationSelectedText)
      End If

      If conn.CanRemoteManageImporterGroups = False Then
        Return New ObjectResult(Of List(Of ImporterGroupInfo))(Nothing, RESStringResources.StationNotEnabledForRemoteImporterGroupManagementText)
      End If

      ' If MyriadUser is Nothing, the null-conditional yields Nothing, so a missing user and
      ' missing directory permissions both count as not logged in.
      If conn.DirectoryDatabase Is Nothing OrElse (DirectCast(conn.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing) Then
        Return New ObjectResult(Of List(Of ImporterGroupInfo))(Nothing, GeneralResources.NotLoggedInText)
      End If

      If conn.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
        Return New ObjectResult(Of List(Of ImporterGroupInfo))(Nothing, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
      End If

      conn.AddToLog(PlayoutStringResources.ReadingImporterGroupsInfoText, AppLogItemStruct.SourceTypeEnum.MyriadPlayout, LoggingLevelEnum.Normal)

      ' This inner Try logs storage failures on the connection itself. Failures in the connection
      ' lookup or the checks fall to the outer Catch, which has no usable connection.
      Try
        Return Await conn.MyriadDatabase.ImporterGroupStorage.ReadImporterGroupInfosAsync(locationId)
      Catch ex As Exception
        conn.AddToLog(String.Format(PlayoutStringResources.FailedToReadImporterGroupsInfoText, ex.ToString), AppLogItemStruct.SourceTypeEnum.MyriadPlayout, LoggingLevelEnum.Normal)
        Return New ObjectResult(Of List(Of ImporterGroupInfo))(ex)
      End Try

    Catch ex As Exception
      ' ReportError gets Nothing for the connection because the lookup itself may be what threw.
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New ObjectResult(Of List(Of ImporterGroupInfo))(ex)
    End Try

  End Function

  ''' <summary>
  ''' Passing Nothing makes WriteImporterGroupWithParams use default parameters.
  ''' </summary>
  Public Async Function WriteImporterGroup(group As ImporterGroup) As Threading.Tasks.Task(Of IntegerResult) Implements IImporterGroupsSr.WriteImporterGroup

    Return Await WriteImporterGroupWithParams(group, Nothing)

  End Function

  ''' <summary>
  ''' The null group check runs before any connection lookup. Validation then runs before the
  ''' station and permission checks, so a malformed group gets its validation error first.
  ''' </summary>
  Public Async Function WriteImporterGroupWithParams(group As ImporterGroup, params As WriteImporterGroupParams) As Task(Of IntegerResult) Implements IImporterGroupsSr.WriteImporterGroupWithParams

    If group Is Nothing Then
      Return New IntegerResult(0, PlayoutStringResources.NoGroupWasSuppliedText)
    End If
    If params Is Nothing Then
      params = New WriteImporterGroupParams()
    End If

    Try

      Dim conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      conn.UpdateMessageReceivedDate()

      ' valEx stays Nothing when ValidateImporterGroup returns normally. Any exception it throws
      ' becomes a failed result with value 0.
      Dim valEx As Exception

      Try
        ValidateImporterGroup(group, conn.MyriadDatabase)
      Catch ex0 As Exception
        valEx = ex0
      End Try

      If valEx IsNot Nothing Then
        Return New IntegerResult(0, valEx)
      End If

      If conn.StationId < 0 Then
        Return New IntegerResult(0, DatabaseResources.NoStationSelectedText)
      End If

      If conn.CanRemoteManageImporterGroups = False Then
        Return New IntegerResult(0, RESStringResources.StationNotEnabledForRemoteImporterGroupManagementText)
      End If

      If conn.DirectoryDatabase Is Nothing OrElse (DirectCast(conn.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing) Then
        Return New IntegerResult(0, GeneralResources.NotLoggedInText)
      End If

      If conn.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
        Return New IntegerResult(0, PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
      End If

      conn.AddToLog(String.Format(ImporterGroupResources.WritingImporterGroupValueText, group.GroupName), AppLogItemStruct.SourceTypeEnum.MyriadPlayout, LoggingLevelEnum.Normal)

      Try
        Dim res = Await conn.MyriadDatabase.ImporterGroupStorage.WriteImporterGroupAsync(group, params)
        ' On success the returned integer is group.Reference, not res. On failure, res is wrapped
        ' and passed back.
        If CommonMethods.IsSuccess(res) Then

          If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
            Dim topic = New MyriadCore6.ServiceMessaging.TopicStructure(MyriadCore6.ServiceMessaging.TopicStructure.TopicEnum.Settings)
            ' The reference is sent as text, so reference 42 becomes "42".
            Dim msg = New Messaging.SettingsChangedMessage() With {.SettingsType = Messaging.SettingsChangedMessage.SettingsTypeEnum.ImporterGroup, .SettingsReferenceString = CStr(group.Reference)}
            ' The send is awaited inside the same Try, so a messaging exception reaches the Catch
            ' below and returns a failed result even though the storage write already succeeded.
            Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, msg)
          End If

          Return New IntegerResult(group.Reference)
        Else
          Return New IntegerResult(res)
        End If
      Catch ex As Exception
        conn.AddToLog(String.Format(PlayoutStringResources.FailedToWriteImporterGroupValueText, group.GroupName, ex.ToString), AppLogItemStruct.SourceTypeEnum.MyriadPlayout, LoggingLevelEnum.Normal)
        Return New IntegerResult(0, ex)
      End Try

    Catch ex As Exception
      ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      Return New IntegerResult(0, ex)
    End Try

  End Function


End Class
