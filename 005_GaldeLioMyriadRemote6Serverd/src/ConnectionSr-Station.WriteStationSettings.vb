Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6.ServiceMessaging
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ConnectionSr
	Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)

	''' <summary>
	''' Saves a station's settings for a remote client once the connection, login, permission
	''' and station licence checks pass. Any exception, including one from a missing connection,
	''' is returned as a failed result.
	''' </summary>
	Public Async Function WriteStationSettings(settings As StationSettings) As Task(Of BooleanResult) Implements IStationSr.WriteStationSettings
		Dim fName As String = GetCurrentMethod()

		Try
			If settings Is Nothing Then
				Return New BooleanResult() With {.FailMessage = My.Resources.PlayoutStringResources.NoSettingsWereSuppliedText}
			End If

			Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			Dim connection = remoteConnection
			connection.UpdateMessageReceivedDate()

			If connection.CanRemoteAdminister = False Then
				remoteConnection.AddToLog(My.Resources.PlayoutStringResources.RejectedWriteStationSettingsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
				Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
			End If

			' Null-conditional access makes a missing user or permission set count as not
			' logged in, so it does not throw.
			If connection.MyriadUser?.MyriadPermissions?.General Is Nothing Then
				Return New BooleanResult() With {.FailMessage = My.Resources.GeneralResources.NotLoggedInText}
			End If

			If connection.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
				DebugAppend("Doesn't have CanEditDatabaseSettings permissions")
				remoteConnection.MyriadDatabase.LogStationActionToHistory(GaldeLio.MyriadDatabaseCore6.SecurityLogging.AppAreaIdsEnum.RemoteEditing, 52, connection.StationId, String.Format(My.Resources.PlayoutStringResources.StationValueSettingsChangeRefusedNoPermissionToEditDatabaseSettingsText, remoteConnection.StationId), Directory6.DirectoryEventStatusEnum.None)
				Return New BooleanResult(False, My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
			End If

			'check that the station exists
			Dim stationInfo = Await connection.MyriadDatabase.ReadStationInfoAsync(settings.StationId, True)
			If stationInfo Is Nothing Then
				DebugAppend($"Station {settings.StationId} does not exist")
				Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.StationValueDoesNotExistInThisDatabaseText, settings.StationId))
			End If

			'check that writing these settings type is supported
			Dim stationEnabler As StationEnablerCodeInfo = Await connection.MyriadDatabase.ReadStationEnablerCodeAsync(settings.StationId, True, False, True)
			' The licence must enable at least one of AnywherePlus, AnywherePro or
			' AnywhereNews. A station with no enabler record is rejected as well.
			If stationEnabler Is Nothing OrElse ((stationEnabler.AnywherePlus = True Or stationEnabler.AnywherePro = True Or stationEnabler.AnywhereNews = True) = False) Then
				remoteConnection.AddToLog(My.Resources.PlayoutStringResources.RejectedWriteStationSettingsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
				Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdministrationFeaturesAreNotEnabledForThisStation)
			End If

			'read complete settings so that those we aren't saving this time 
			Dim settingsResult = connection.MyriadDatabase.ReadStationSettings(settings.StationId)
			If settingsResult?.Result Is Nothing Then
				DebugAppend($"Station {settings.StationId} Settings not read")
				Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.StationSettingsWereNotReadFromDatabaseText, settings.StationId))
			End If
			Dim completeSettings = settingsResult.Result

			'keep original settings for sections that not editable in the app & might come from NMS
			If settings.Scheduling Is Nothing Then settings.Scheduling = completeSettings.Scheduling
			If settings.MainLogs Is Nothing Then settings.MainLogs = completeSettings.MainLogs
			If settings.AdvertLogs Is Nothing Then settings.AdvertLogs = completeSettings.AdvertLogs
			If settings.Split Is Nothing Then settings.Split = completeSettings.Split
			' Dropbox tokens always come from the stored record, so a client can never change
			' them. This needs both log sections to be non-null at this point.
			settings.MainLogs.DropboxToken = completeSettings.MainLogs.DropboxToken
			settings.MainLogs.DropboxRefreshToken = completeSettings.MainLogs.DropboxRefreshToken
			settings.AdvertLogs.DropboxToken = completeSettings.AdvertLogs.DropboxToken
			settings.AdvertLogs.DropboxRefreshToken = completeSettings.AdvertLogs.DropboxRefreshToken

			'Settings that may not be being edited in older Myriad versions that will be replaced with an older value
			If connection.ClientApplicationType = GaldeLio.MyriadDatabaseCore6.Connections.MyriadApplicationTypeEnum.MyriadPlayout OrElse connection.ClientApplicationType = GaldeLio.MyriadDatabaseCore6.Connections.MyriadApplicationTypeEnum.RES Then
				' Playout and RES clients older than 6.7, or that gave no version, have these five
				' scheduling fields replaced with the stored values, as those clients do not edit them.
				If connection.ClientSoftwareVersion Is Nothing OrElse connection.ClientSoftwareVersion < New Version(6, 7) Then
					Dim oldSettings = connection.MyriadDatabase.GetStationSettings(settings.StationId, True)

					settings.Scheduling.AutoScheduleHoursAhead = oldSettings.Scheduling.AutoScheduleHoursAhead
					settings.Scheduling.AutoScheduleCustomDays = oldSettings.Scheduling.AutoScheduleCustomDays
					settings.Scheduling.AutoScheduleHoursAheadMinsPastHour = oldSettings.Scheduling.AutoScheduleHoursAheadMinsPastHour

					settings.Scheduling.ScheduleAdverts = oldSettings.Scheduling.ScheduleAdverts
					settings.Scheduling.DelayAdvertLogMerge = oldSettings.Scheduling.DelayAdvertLogMerge
				End If
			End If

			If RemoteEditEngine.Current.EnabledFeatures.IsCloudStation Then
				settings.EnforceCloudSettingRequirements(False)
			End If

			' When the write does not report True, nothing below runs and that result is
			' returned unchanged, which may be Nothing.
			Dim result = Await DbCoreShared.WriteStationSettingsAsync(connection.MyriadDatabase, settings, False)
			If result?.Result = True Then
				remoteConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.WrittenStationSettingsValueText, stationInfo.ToString), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
				Dim records As New EventItem(SecurityLogging.AppAreaIdsEnum.RemoteEditing, SecurityLogging.ActionIdsEnum.WriteSettings, remoteConnection.StationName, "", Directory6.DirectoryEventStatusEnum.Logged)
				remoteConnection.MyriadDatabase.LogActionToHistory(records, settings.StationId)

				' Both database layers are refreshed so that later reads on either one see the
				' saved values.
				connection.MyriadDatabase.RefreshStationSettings(settings.StationId, True) 'so that DB layer has up to date record
				RemoteEditEngine.Current.InternalMyriadDatabase.RefreshStationSettings(settings.StationId, True)
				'Notify Widgets via the Widget Messaging topic using Azure Service Bus
				If Not RemoteEditEngine.Current.AzureMessagingProvider Is Nothing Then
					Dim topic As New TopicStructure(TopicStructure.TopicEnum.WidgetMessaging)
					Dim message As New Messaging.SettingsChangedMessage With {
						.SettingsType = Messaging.SettingsChangedMessage.SettingsTypeEnum.StationSettings,
						.SettingsReference = settings.StationId}
					' This is awaited inside the outer Try. If sending fails, the caller gets
					' a failure even though the settings are already saved.
					Await RemoteEditEngine.Current.AzureMessagingProvider.SendTopicMessageAsync(topic, message)
				End If
				'this is temporary to allow me to review what RES has been trying to update/not 
				Try
					Dim snapshotSettings = RemoteEditEngine.Current.InternalMyriadDatabase.GetStationSettings(settings.StationId, True)
					Dim snapshotJson As JObject = If(snapshotSettings Is Nothing, Nothing, JObject.FromObject(snapshotSettings))
					If snapshotJson IsNot Nothing Then
						' Every property at any depth whose name ends in "Token", in any case,
						' is masked before the JSON reaches disk. ToList takes a copy so that
						' replacing values does not alter the sequence being enumerated.
						For Each tokenProperty In snapshotJson.Descendants().OfType(Of JProperty)().Where(Function(p) p.Name.EndsWith("Token", StringComparison.OrdinalIgnoreCase)).ToList()
							tokenProperty.Value = "(hidden)"
						Next
					End If
					' With no settings this serialises to the JSON text "null".
					Dim s = JsonConvert.SerializeObject(snapshotJson)

					Dim snapshotFile = IO.Path.Combine(remoteConnection.MyriadDatabase.FileLocations.Logs, "StationSettings")
					If CreateDirectory(snapshotFile, False) Then
						' The "s" format gives yyyy-MM-ddTHH:mm:ss. The colons become dashes
						' because they are not allowed in Windows file names.
						snapshotFile = IO.Path.Combine(snapshotFile, $"Snapshot-Station({settings.StationId})-{Environment.MachineName}-{remoteConnection.Username}(Remote)-{DateTime.UtcNow.ToString("s").Replace(":", "-")}.json")

						Try
							System.IO.File.WriteAllText(snapshotFile, s)
							DebugAppend($"written snapshot of settings to  '{snapshotFile}'")
						Catch ex As Exception
							' The error goes into the connection's log, and the method still
							' returns the successful result.
							Dim errorText As String = ReportError($"writing a snapshot of the Station Settings to '{snapshotFile}' (although the settings have been successfully saved to the database) ", ex, True)
							remoteConnection.AddToLog(errorText, AppLogItemStruct.SourceTypeEnum.Playout, RemoteLogging.LoggingLevelEnum.Normal)
						End Try
					End If
				Catch ex As Exception
					ReportError($"creating a snapshot of the Station Settings (although your settings have been successfully saved to the database) ", ex, True)
				End Try


			End If

			DebugAppend(DebugMode, $"Result {result?.ToString}")
			Return result
		Catch ex As Exception
			ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
			Return New BooleanResult(ex)
		Finally
			ExitMethod(fName)
		End Try
	End Function

End Class
