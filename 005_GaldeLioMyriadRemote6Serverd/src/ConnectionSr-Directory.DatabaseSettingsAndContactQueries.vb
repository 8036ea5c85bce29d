' Handles remote clients' requests to save database settings and to read directory contacts. Each
' method first finds the caller's connection from the hub connection id and marks it as active. It
' then runs its checks in order and passes the request on to the database objects. Failures come
' back as result objects rather than thrown exceptions, and the Finally blocks pair every
' EnterMethod with an ExitMethod.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports Microsoft.AspNet.SignalR
Imports Newtonsoft.Json

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)

#Region "Database"
  ''' <summary>
  ''' The checks run in this order: settings present, remote admin enabled, logged in, then
  ''' CanEditDatabaseSettings. After a successful write the method logs, reloads, notifies and
  ''' writes a JSON snapshot to disk.
  ''' </summary>
  Public Async Function WriteDatabaseSettingsWithParams(settings As DatabaseSettings, params As IDatabaseSr.WriteDatabaseSettingsParams) As Task _
    (Of BooleanResult) _
    Implements IDatabaseSr.WriteDatabaseSettingsWithParams
    BRDebug.EnterMethod()
    Try
      ' This returns before the connection lookup, so nothing is logged for the connection.
      If settings Is Nothing Then
        Return New BooleanResult With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoSettingsWereSuppliedText}
      End If

      Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      With connection
        .UpdateMessageReceivedDate()

        ' This rejection goes only to the connection log, while the permission failure below is
        ' also written to the security history as a Failure.
        If Not .CanRemoteAdminister Then
          connection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedWriteDatabaseSettingsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Information, RemoteLogging.LoggingLevelEnum.Normal)
          Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
        End If

        ' Any missing link in the user, permissions or General chain counts as not logged in. This
        ' check must come before the next one, which dereferences the chain without
        ' null-conditionals.
        If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
          Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
        End If

        If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
          Dim errMsg = "Doesn't have CanEditDatabaseSettings permissions"
          BRDebug.Append(errMsg)
          connection.MyriadDatabase.LogActionToHistory(SecurityLogging.AppAreaIdsEnum.DatabaseSettings, 51, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionToEditDatabaseSettingsText, DirectoryEventStatusEnum.Failure)
          Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
        End If

        ' Only these ten media fields are overwritten with the stored values, so the rest of the
        ' client's media section is still saved. The caller's settings object is changed in place.
        If params.PreserveMediaFormatSettings Then
          Dim existingMedia = DirectCast(.MyriadDatabase, MyriadDatabaseBase).DatabaseSettings.Media
          With settings.Media
            .PeakFilesEnabled = existingMedia.PeakFilesEnabled
            .PeakFilesCreateOnImport = existingMedia.PeakFilesCreateOnImport
            .PeakFilesCreateWhileRecording = existingMedia.PeakFilesCreateWhileRecording
            .ExportCueSheetInformation = existingMedia.ExportCueSheetInformation
            .ExportCueSheetFileFormat = existingMedia.ExportCueSheetFileFormat
            .PrimaryAudioFormat = existingMedia.PrimaryAudioFormat
            .PreviewAudioFormat = existingMedia.PreviewAudioFormat
            .ExportTransportFileAudioFormat = existingMedia.ExportTransportFileAudioFormat
            .UsePreviewAudioFormat = existingMedia.UsePreviewAudioFormat
            .RemoteHighQualityAudioFormat = existingMedia.RemoteHighQualityAudioFormat
          End With
        End If

        If params.PreserveRemoteSettings Then
          ' This replaces the whole Remote section with the stored one, not just selected fields.
          settings.Remote = DirectCast(.MyriadDatabase, MyriadDatabaseBase).DatabaseSettings.Remote
        End If

        If RemoteEditEngine.Current.EnabledFeatures.IsCloudStation Then
          settings.EnforceCloudSettingRequirements(False)
        End If

        Dim res = Await DbCoreShared.WriteDatabaseSettingsAsync(.MyriadDatabase, settings)

        ' A Nothing result makes the condition false, so no reload or snapshot happens, and
        ' Nothing is returned below.
        If res?.Result Then
          connection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.WrittenDatabaseSettingsText, AppLogItemStruct.SourceTypeEnum.Information, RemoteLogging.LoggingLevelEnum.Normal)
          connection.MyriadDatabase.LogActionToHistory(SecurityLogging.AppAreaIdsEnum.DatabaseSettings, 51, "", DirectoryEventStatusEnum.Success)

          ' Settings are reloaded from the database before the engine reload and notification
          ' runs.
          Await .MyriadDatabase.ReloadSettingsAsync(True)
          Await RemoteEditEngine.Current.TriggerDatabaseSettingsReloadAndNotifyAsync()

          Try
            ' The snapshot is taken from the engine's internal database after the reload, not from
            ' the incoming settings object.
            Dim json = JsonConvert.SerializeObject(DirectCast(RemoteEditEngine.Current.InternalMyriadDatabase, MyriadDatabaseBase).DatabaseSettings)
            Dim snapshotPath = IO.Path.Combine(DirectCast(.MyriadDatabase, MyriadDatabaseBase).FileLocations.Logs, "DatabaseSettings")
            ' If CreateDirectory returns False, no snapshot is written and nothing is logged.
            If SharedMethods.CreateDirectory(snapshotPath, False) Then
              ' The "s" format gives a sortable time such as T09:05:30, and the colons are
              ' replaced because they are not allowed in Windows file names, so this becomes
              ' T09-05-30.
              snapshotPath = IO.Path.Combine(snapshotPath, $"Snapshot-{Environment.MachineName}-{.Username}(Remote)-{Date.UtcNow.ToString("s").Replace(":", "-")}.json")
              Try
                IO.File.WriteAllText(snapshotPath, json)
                BRDebug.Append($"written snapshot of settings to  '{snapshotPath}'")
              Catch ex As Exception
                ' A failed file write is reported in the connection log, but the successful result
                ' is still returned.
                Dim msg = BRDebug.ReportError($"writing a snapshot of the Database Settings to '{snapshotPath}' (although the settings have been successfully saved to the database) ", ex, True)
                connection.AddToLog(msg, AppLogItemStruct.SourceTypeEnum.Error, RemoteLogging.LoggingLevelEnum.Normal)
              End Try
            End If
          Catch ex As Exception
            ' Other snapshot failures are only reported through BRDebug and do not change the
            ' result.
            BRDebug.ReportError("creating a snapshot of the Database Settings (although your settings have been successfully saved to the database) ", ex, True)
          End Try
        End If

        BRDebug.Append($"Result {res?.ToString()}")
        Return res
      End With

    Catch ex As Exception
      ' Any exception, whatever its cause, is reported with the connection-not-found text and
      ' becomes a failed result.
      BRDebug.ReportError(Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New BooleanResult(ex)
    Finally
      BRDebug.ExitMethod()
    End Try
  End Function
#End Region

#Region "Directory"
  ''' <summary>
  ''' The caller needs a selected station (StationId of 0 or more), a directory database, and
  ''' directory permissions on the logged-in user.
  ''' </summary>
  Public Async Function ReadAllContactsWithStreamUrl() As Task _
    (Of ObjectResult(Of List(Of ContactUrlStreamInfo))) _
    Implements IVoiceTracksSr.ReadAllContactsWithStreamUrl
    BRDebug.EnterMethod()
    Try
      Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      connection.UpdateMessageReceivedDate()

      If connection.StationId < 0 Then
        Dim errMsg = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText
        BRDebug.Append(errMsg)
        Return New ObjectResult(Of List(Of ContactUrlStreamInfo))(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoStationSelectedText)
      End If

      ' DirectCast throws if MyriadUser is not a Contact, and the outer Catch turns that exception
      ' into a failed result.
      If connection.DirectoryDatabase Is Nothing OrElse DirectCast(connection.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
        Dim errMsg = "Not logged in"
        BRDebug.Append(errMsg)
        Return New ObjectResult(Of List(Of ContactUrlStreamInfo))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
      End If

      ' Errors thrown while reading are returned inside the result without a BRDebug error report,
      ' unlike the errors caught by the outer handler.
      Try
        Return Await connection.DirectoryDatabase.ReadContactsWithStreamUrlAsync
      Catch ex As Exception
        Return New ObjectResult(Of List(Of ContactUrlStreamInfo))(ex)
      End Try

    Catch ex As Exception
      BRDebug.ReportError(Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New ObjectResult(Of List(Of ContactUrlStreamInfo))(ex)
    Finally
      BRDebug.ExitMethod()
    End Try
  End Function

  ''' <summary>
  ''' The only check is CanRemoteManageDirectory. A Nothing modifiedSinceUtc is passed unchanged to
  ''' the directory query.
  ''' </summary>
  Public Async Function ReadContactsModifiedSince(elementType As DirectoryElementTypeEnum, modifiedSinceUtc As Date?) As Task _
    (Of ObjectResult(Of List(Of DirectoryElementModifiedSinceResult))) _
    Implements ISessionSr.ReadContactsModifiedSince
    BRDebug.EnterMethod($"elementType:{elementType}, modifiedSinceUtc: {modifiedSinceUtc}")
    Try
      Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      connection.UpdateMessageReceivedDate()

      If connection.CanRemoteManageDirectory = False Then
        Dim errMsg = "Does not have Manage Schedule feature"
        BRDebug.Append(errMsg)
        Return New ObjectResult(Of List(Of DirectoryElementModifiedSinceResult))(Nothing, Core.My.Resources.RESStringResources.StationNotEnabledForRemoteSecurityManagementText)
      End If

      ' This is logged at Verbose level, so whether it appears depends on the connection's logging
      ' level.
      connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingListOfValueSecurityDatabaseItemsLastModifiedText, elementType), AppLogItemStruct.SourceTypeEnum.Information, RemoteLogging.LoggingLevelEnum.Verbose)

      Return Await connection.DirectoryDatabase.ReadElementsModifiedSinceAsync(elementType, modifiedSinceUtc)

    Catch ex As Exception
      Dim msg = BRDebug.ReportError(Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      ' Unlike the other methods, this result carries the message returned by ReportError as well
      ' as the exception.
      Return New ObjectResult(Of List(Of DirectoryElementModifiedSinceResult))(msg, ex)
    Finally
      BRDebug.ExitMethod()
    End Try
  End Function

#End Region

End Class
