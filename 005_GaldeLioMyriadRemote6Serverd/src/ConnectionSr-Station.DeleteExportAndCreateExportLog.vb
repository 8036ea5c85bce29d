' Two SignalR hub methods let a remote client delete a station's export settings and render a
' station export log as text. Both look up the caller's connection from the SignalR connection id
' and refresh its last-message time. They then check login and permissions, confirm the station
' exists and check that the station's enabler code carries the required feature before doing any
' work. A successful deletion sends a settings-changed topic message when an Azure messaging
' provider is configured. Log creation runs the station exporter into a temporary folder, reads
' back the produced file and removes the folder. Expected failures come back as result objects
' with FailMessage set rather than as exceptions.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadDatabaseCore6
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.Scheduling
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IStationSr


#Region "Methods"
    ''' <summary>
    ''' Checks run in a fixed order: a non-positive reference is rejected before any connection
    ''' lookup, then come the remote-administration flag, login, the CanEditDatabaseSettings
    ''' permission, station existence and the enabler code.
    ''' </summary>
    Public Async Function DeleteStationExportSettings(stationId As Integer, reference As Integer) As Task(Of BooleanResult) Implements IStationSr.DeleteStationExportSettings
        Try
            If reference <= 0 Then Return New BooleanResult With {.FailMessage = PlayoutStringResources.NoStationExportSettingsWereSuppliedText}
            Dim mainCon = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With mainCon
                .UpdateMessageReceivedDate()
                If Not .CanRemoteAdminister Then
                    mainCon.AddToLog(PlayoutStringResources.RejectedWriteStationExportRemoteAdministrationNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                    Return New BooleanResult With {.FailMessage = RemoteResources.RemoteAdminFeaturesNotEnabledErrorText}
                End If

                ' The null-conditional chain treats a missing user, permission set or general
                ' permission block as not logged in; it must come before the next line, which
                ' dereferences the same chain without null checks.
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New BooleanResult With {.FailMessage = GeneralResources.NotLoggedInText}
                If Not .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then
                    Debug.Append("Doesn't have CanEditDatabaseSettings permissions")
                    Return New BooleanResult With {.FailMessage = PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText}
                End If
            End With

            Dim station = Await mainCon.MyriadDatabase.ReadStationInfoAsync(stationId, True)
            If station Is Nothing Then
                Debug.Append($"Station {stationId} does not exist")
                Return New BooleanResult With {.FailMessage = String.Format(PlayoutStringResources.StationValueDoesNotExistInThisDatabaseText, stationId)}
            End If
            Dim enablerCode = Await mainCon.MyriadDatabase.ReadStationEnablerCodeAsync(stationId, True, False, True)
            ' Any one of AnywherePlus, AnywherePro or AnywhereNews is enough. OrElse handles a
            ' missing enabler code before the plain Or operands are read.
            If enablerCode Is Nothing OrElse Not (enablerCode.AnywherePlus Or enablerCode.AnywherePro Or enablerCode.AnywhereNews) Then
                mainCon.AddToLog(PlayoutStringResources.RejectedWriteStationExportRemoteAdministrationNotEnabledInEnablerCodeText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                Return New BooleanResult With {.FailMessage = RemoteResources.RemoteAdministrationFeaturesAreNotEnabledForThisStation}
            End If

            ' The export is deleted by reference alone; stationId serves only the checks, the log
            ' text and the broadcast message.
            Dim ret = Await mainCon.MyriadDatabase.DeleteStationExportAsync(reference)
            ' If ret is Nothing the condition is treated as False, so nothing is logged or
            ' broadcast, and Nothing is returned to the caller below.
            If ret?.Result Then
                mainCon.AddToLog(String.Format(PlayoutStringResources.DeletedStationExportText, station.ToString), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)

                If RemoteEditEngine.Current.AzureMessagingProvider IsNot Nothing Then
                    Dim topic = New TopicStructure(TopicStructure.TopicEnum.StationExportSettings)
                    ' The message identifies the station, not the deleted export reference, so
                    ' receivers learn which station's export settings changed.
                    Dim msg = New Messaging.SettingsChangedMessage With {
                    .SettingsType = Messaging.SettingsChangedMessage.SettingsTypeEnum.StationExportSettings,
                    .SettingsReference = stationId
                }
                    Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, msg)
                End If
            End If
            Debug.Append($"Delete result {ret?.ToString}")
            Return ret

        Catch ex As Exception
            ' Any exception, whatever its cause, is logged with the same fixed text and wrapped in
            ' a failed BooleanResult.
            Debug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New BooleanResult(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unlike deletion, this requires the log mass-edit permission and the SchedulePlus feature
    ''' rather than remote administration or an Anywhere feature.
    ''' </summary>
    Public Async Function CreateStationExportLog(stationId As Integer, paramsJ As JObject) As Task(Of StringResult) Implements IStationSr.CreateStationExportLog
        Try
            ' Parameters arrive as loose JSON and are mapped onto CreateStationExportLogParams;
            ' missing or undecodable settings end the call here.
            Dim params = GetItemFromJObject(Of IStationSr.CreateStationExportLogParams)(paramsJ)
            If params?.Settings Is Nothing Then Return New StringResult With {.FailMessage = PlayoutStringResources.NoStationExportSettingsWereSuppliedText}

            Dim mainCon = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            With mainCon
                .UpdateMessageReceivedDate()
                If .MyriadUser?.MyriadPermissions?.General Is Nothing Then Return New StringResult With {.FailMessage = GeneralResources.NotLoggedInText}
                If Not mainCon.MyriadUser.MyriadPermissions.Log.CanMassEditLogRemotely Then
                    Debug.Append("Doesn't have CanMassEditLogRemotely permissions")
                    Return New StringResult With {.FailMessage = PlayoutStringResources.YouDontHaveCorrectPermissionsToMassEditLogRemotelySoYouCannotUseStationExportsText}
                End If
            End With

            Dim station = Await mainCon.MyriadDatabase.ReadStationInfoAsync(stationId, True)
            If station Is Nothing Then
                Debug.Append($"Station {stationId} does not exist")
                Return New StringResult With {.FailMessage = String.Format(PlayoutStringResources.StationValueDoesNotExistInThisDatabaseText, stationId)}
            End If

            Dim enablerCode = Await mainCon.MyriadDatabase.ReadStationEnablerCodeAsync(stationId, True, False, True)
            If enablerCode Is Nothing OrElse Not enablerCode.SchedulePlus Then
                mainCon.AddToLog(PlayoutStringResources.RejectedReadStationExportStationNotEnabledForMyriadScheduleProText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                Return New StringResult With {.FailMessage = PlayoutStringResources.StationNotEnabledForScheduleProText}
            End If

            ' Client-supplied settings are overridden so the export always targets this station
            ' and a fresh folder under the system temp path, named by a new GUID, with Prefix
            ' "Export" and an empty filename format.
            params.Settings.StationId = stationId
            params.Settings.LogFilesLocation.LocationType = LogFilesLocation.LocationTypeEnum.FromStationExportSettings
            params.Settings.LogFilesLocation.Prefix = "Export"
            params.Settings.LogFilesLocation.FilenameFormat = ""
            params.Settings.LogFilesLocation.FirstFilePath = IO.Path.Combine(IO.Path.GetTempPath(), "MyriadRES", Guid.NewGuid.ToString)
            If Not SharedMethods.CreateDirectory(params.Settings.LogFilesLocation.FirstFilePath, True) Then Return New StringResult With {.FailMessage = PlayoutStringResources.CouldNotCreateTemporaryFolderForExportText}

            ' Only the first filename generated for StartDateUtc is read back as the result.
            Dim destPath = params.Settings.LogFilesLocation.GetLogFilenames(params.StartDateUtc, False)?.FirstOrDefault()
            If String.IsNullOrWhiteSpace(destPath) Then Return New StringResult With {.FailMessage = PlayoutStringResources.CouldNotDetermineValidDestinationFilePathText}

            Dim sp = New SendToStationExportsParams With {
                .StartDateUtc = params.StartDateUtc,
                .EndDateUtc = params.EndDateUtc,
                .Stations = New List(Of ScheduleLogParams.StationExportsDisplayTask)
            }
            ' The exporter receives a one-station task list built from the overridden settings.
            Dim sst = New ScheduleLogParams.StationExportsDisplayTask(params.Settings, True)
            sp.Stations.Add(sst)
            Dim exp = New StationExporter(mainCon.MyriadDatabase, station)
            ' The export cannot be cancelled once started.
            Dim ret = Await exp.SendToStationExportsAsync(sp, Threading.CancellationToken.None)
            ' The string comparison is true only for a non-empty FailMessage; a Nothing ret passes
            ' on to the file read.
            If ret?.FailMessage > "" Then Return New StringResult(ret)

            Dim fileText As String
            Try
                ' The file is read before its folder is deleted, so the text is kept in memory for
                ' the reply.
                fileText = IO.File.ReadAllText(destPath)
            Catch ex As Exception
                Return New StringResult With {.FailMessage = String.Format(PlayoutStringResources.CouldNotReadExportedLogFile0Text, destPath, ex.Message)}
            End Try

            Try
                ' This deletes the folder holding destPath and everything beneath it. A failed
                ' delete is only reported and the exported text is still returned.
                Dim di = IO.Path.GetDirectoryName(destPath)
                If IO.Directory.Exists(di) Then IO.Directory.Delete(di, True)
            Catch ex As Exception
                Debug.ReportError(Nothing, PlayoutStringResources.CouldNotDeleteTemporaryExportFolderText, ex, False, False)
            End Try
            Return New StringResult(fileText)

        Catch ex As Exception
            ' The text returned by ReportError becomes the FailMessage, and the exception is
            ' attached for the client.
            Dim s = Debug.ReportError(Nothing, "couldn't find connection", ex, True, False)
            Return New StringResult With {.FailMessage = s, .Exception = ex}
        End Try
    End Function


#End Region

End Class
