' Serves SignalR hub calls on ConnectionSr for clearing log-change notifications, checking whether
' a scheduled log hour may be edited, and reading media item data. Each call first looks up the
' caller's connection by its SignalR connection id and stamps its message-received date, then
' passes the work to the connection's database or service objects. The outcome goes back to the
' client wrapped in a result object. Exceptions are caught and returned inside that result rather
' than thrown to the client. A stationId of -1 stands for the caller's own station, and the edit
' checks treat a zero CanEditHourResult as permission granted.
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.DataLocations
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.Multimedia6
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports ServerCommon6

Partial Public Class ConnectionSr
Inherits Hub(Of ICallbackSr)
Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, ITasksSr, IConnectionSr, IDirectorySr, IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr


	''' <summary>
	''' Removes a LogChangeNotification after we've updated the scheduled log. This tells the server that's it's ok to update the schedule from the log item
	''' </summary>
	''' <param name="stationId"></param>
	''' <param name="notificationReference"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RemoveLogChangeNotification(ByVal stationId As Integer, ByVal notificationReference As Integer) As VoidResult Implements IVoiceTracksSr.RemoveLogChangeNotification
		Try
			' The connection is found by the SignalR Context.ConnectionId, so a call that does not
			' map to a known session fails here and ends up in the Catch.
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			' -1 is a sentinel for the station already attached to this connection, so clients
			' need not know their own station id.
			If stationId = -1 Then stationId = currentConnection.StationId

			currentConnection.RemoveLogChangeNotification(stationId, notificationReference)
			Return New VoidResult()
		Catch ex As Exception
			' Failures come back to the client as a VoidResult carrying the exception, instead of
			' raising a hub error.
			Return New VoidResult(ex)
		End Try
	End Function



#Region "Log Permsissions"

	''' <summary>
	''' Checks an hour the caller chooses, with no pre-connect fallback to the next hour, unlike
	''' CanEditCurrentScheduledLogHour below.
	''' </summary>
	Public Function CanEditScheduledLogHour(ByVal stationId As Integer, ByVal hourUtc As DateTime) As BooleanResult Implements IScheduleSr.CanEditScheduledLogHour
		Try
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			If stationId = -1 Then stationId = currentConnection.StationId

			' The on-air controller check is made for the calendar date of the requested UTC hour,
			' not for today.
			Dim iIsOnAirController As Boolean = PlayoutCoreShared.IsOnAirControllerCheck(hourUtc.Date, currentConnection)


			Dim oResult As PlayoutCoreShared.CanEditHourResultEnum = PlayoutCoreShared.CanEditHourResult(currentConnection.MyriadUser, currentConnection.MyriadDatabase.DatabaseName, stationId, iIsOnAirController, hourUtc, True)
			' Zero is the allowed value; any other enum value is sent back by name as the refusal
			' message.
			If oResult = 0 Then
				Return New BooleanResult(True)
			Else
				Return New BooleanResult(False, oResult.ToString)
			End If

		Catch ex As Exception
			Return New BooleanResult(False, ex)
		End Try

	End Function

	''' <summary>
	''' Checks whether we are allowed to edit the log for the current hour. Not exposed via SignalR.
	''' </summary>
	''' <param name="stationId"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Function CanEditCurrentScheduledLogHour(ByVal stationId As Integer, ByVal allowPreConnectTime As Boolean, ByVal forceIsOnAirController As Boolean) As BooleanResult
		Try
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			If stationId = -1 Then stationId = currentConnection.StationId

			' The on-air controller check here always uses today's UTC date, because this method
			' only ever checks the current hour.
			Dim iIsOnAirController As Boolean = PlayoutCoreShared.IsOnAirControllerCheck(Date.UtcNow.Date, currentConnection)

			' A caller inside the server can force on-air controller rights regardless of what the
			' check found.
			If forceIsOnAirController Then iIsOnAirController = True

			Dim dCheckTime As Date = Date.UtcNow

			Dim oResult As PlayoutCoreShared.CanEditHourResultEnum = PlayoutCoreShared.CanEditHourResult(currentConnection.MyriadUser, currentConnection.MyriadDatabase.DatabaseName, stationId, iIsOnAirController, dCheckTime, True)
			If oResult = 0 Then
				Return New BooleanResult(True)
			Else
				' If the current hour is refused, the next hour may still be accepted when
				' pre-connect is allowed and switched on in the server security settings.
				If allowPreConnectTime Then
					If My.Application.RemoteEditServerSettings.Security.UseScheduledLogPreConnectMinutes Then
						' Worked example: with ScheduledLogPreConnectMinutes = 10 the threshold is
						' 50, so from minute 50 to 59 the next hour is checked. With 0 the
						' threshold is 60, which Minute (0 to 59) never reaches, so no next-hour
						' check happens.
						If Date.UtcNow.Minute >= 60 - My.Application.RemoteEditServerSettings.Security.ScheduledLogPreConnectMinutes Then
							dCheckTime = dCheckTime.AddHours(1)
							oResult = PlayoutCoreShared.CanEditHourResult(currentConnection.MyriadUser, currentConnection.MyriadDatabase.DatabaseName, stationId, iIsOnAirController, dCheckTime, True)
							If oResult = 0 Then
								Return New BooleanResult(True)
							End If
						End If
					End If
				End If
				' The message is the last check's result: the current hour's refusal, or the next
				' hour's if that was also tried and refused.
				Return New BooleanResult(False, oResult.ToString)
			End If

		Catch ex As Exception
			Return New BooleanResult(False, ex)
		End Try

	End Function

#End Region

#Region "Media"

	Public Function ReadMediaItem(ByVal mediaId As Integer, ByVal additionalInfo As MediaItemAdditionalInfoEnum, ByVal useReadCache As Boolean) As ObjectResult(Of MediaItem) Implements IMediaSr.ReadMediaItem
		Try
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			' The useReadCache flag is passed straight through to the service instance, which does
			' the actual read.
			Dim oMediaItem As MediaItem = currentConnection.ServiceInstance.ReadMediaItem(mediaId, additionalInfo, True, useReadCache)

			Return New ObjectResult(Of MediaItem)(oMediaItem)
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New ObjectResult(Of MediaItem)(ex)
		End Try
	End Function

	Public Function ReadMediaItemFileInfo(ByVal mediaId As Integer) As MyriadMedia.ReadMediaItemFileInfoResult Implements IMediaSr.ReadMediaItemFileInfo
		Try
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			' The database's own result object is returned unchanged; only the exception path
			' builds a new one from the reported error text.
			Return currentConnection.MyriadDatabase.Media.ReadMediaItemFileInfo(mediaId)
		Catch ex As Exception
			Dim sError As String = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New MyriadMedia.ReadMediaItemFileInfoResult(sError, ex)
		End Try
	End Function

	Public Function GetMediaItemFilename(ByVal mediaId As Integer, ByVal formatType As AudioFormat.FormatTypeEnum) As ObjectResult(Of String) Implements IMediaSr.GetMediaItemFilename
		Try
			Dim sFilename As String = String.Empty
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			' Each filename request is written to the connection's log at Normal level before the
			' database is queried.
			currentConnection.AddToLog(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.GetMediaItemFilenameForValueText, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

			' Path.GetFileName strips the directory, so only the bare file name reaches the
			' client.
			sFilename = Path.GetFileName(currentConnection.MyriadDatabase.Media.GetItemFilename(mediaId, formatType))
			Return New ObjectResult(Of String)(sFilename)
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New ObjectResult(Of String)(ex)
		End Try
	End Function

	Public Function ReadMediaItemFiles(ByVal mediaId As Integer, ByVal includeSubFolders As Boolean) As ObjectResult(Of List(Of String)) Implements IMediaSr.ReadMediaItemFiles
		Try
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			' This reuses the same log text as GetMediaItemFilename, so both calls look alike in
			' the connection log.
			currentConnection.AddToLog(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.GetMediaItemFilenameForValueText, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

			Dim sBasePath As String = currentConnection.MyriadDatabase.Media.GetMediaItemBasePath(mediaId, LocationTypeEnum.Primary)
			Dim oResultFiles As New List(Of String)
			Dim oFiles As List(Of String) = currentConnection.MyriadDatabase.Media.GetMediaItemFiles(mediaId, LocationTypeEnum.Primary, includeSubFolders)

			' A Nothing file list from the database yields an empty list rather than an error.
			If oFiles IsNot Nothing Then
				For Each sFile As String In oFiles
					' Lowercasing the extension means ".LST" and ".Inf" are excluded the same way
					' as ".lst" and ".inf".
					Dim sExtension As String = Path.GetExtension(sFile).ToLower
					If sExtension <> ".lst" AndAlso sExtension <> ".inf" Then
						' Paths are made relative to the item's primary base path. For example,
						' base "D:\Media\123" with file "D:\Media\123\sub\a.wav" gives
						' "sub\a.wav". A file outside the base path is returned unchanged.
						oResultFiles.Add(sFile.Replace(sBasePath & "\", ""))
					End If
				Next
			End If

			Return New ObjectResult(Of List(Of String))(oResultFiles)
		Catch ex As Exception
			Dim sError As String = ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New ObjectResult(Of List(Of String))(sError, ex)
		End Try
	End Function

	Public Function FindFirstAvailableMediaId(ByVal fromId As Integer) As IntegerResult Implements IMediaSr.FindFirstAvailableMediaId
		Try
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			currentConnection.AddToLog(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.FindFirstAvailableMediaIdAfterValueText, fromId), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

			' The search starts at fromId + 1, so fromId itself is never returned. For example,
			' fromId 100 starts the search at 101.
			Dim iMediaId As Integer = currentConnection.MyriadDatabase.Media.ReadFirstAvailableId(fromId + 1, True)
			' An id the database reports as invalid is turned into 0, which is the client's signal
			' that none was found.
			If Not currentConnection.MyriadDatabase.Media.IsMediaIdValid(iMediaId) Then
				iMediaId = 0
			End If

			Return New IntegerResult(iMediaId)
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New IntegerResult(0, ex)
		End Try
	End Function

	Public Function FindFirstAvailablePersonalMediaId() As IntegerResult Implements IMediaSr.FindFirstAvailablePersonalMediaId
		Try
			Dim iMediaId As Integer
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			' The With block runs against the same connection object, so the log entry and the
			' lookup both belong to this session.
			With currentConnection
				.UpdateMessageReceivedDate()
				.AddToLog(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.FindFirstAvailablePersanalMediaIdText, AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)
				' The search depends on the connection's Myriad user, so different users can get
				' different ids.
				iMediaId = .MyriadDatabase.Media.FindFirstAvailablePersonalMediaId(currentConnection.MyriadUser, True)
			End With

			Return New IntegerResult(iMediaId)
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New IntegerResult(0, ex)
		End Try
	End Function

	Public Function ReadMediaItemHasPreviousVersions(ByVal mediaId As Integer) As BooleanResult Implements IMediaSr.ReadMediaItemHasPreviousVersions
		Try
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			' Only whether any previous version comes back matters here; the version list itself
			' is dropped.
			Dim oVersions As ObjectResult(Of List(Of MyriadMedia.DeletedItemInfo)) = currentConnection.MyriadDatabase.Media.ReadMediaItemPreviousVersions(mediaId, 1, Nothing)
			' The null-conditional guards both a Nothing result object and a Nothing list; either
			' case counts as no previous versions.
			If oVersions?.Result IsNot Nothing AndAlso oVersions.Result.Any() Then
				Return BooleanResult.TrueResult()
			End If

			Return BooleanResult.FalseResult()
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New BooleanResult(ex)
		End Try
	End Function

	Public Function ReadMediaItemPreviousVersions(ByVal mediaId As Integer) As ObjectResult(Of List(Of MyriadMedia.DeletedItemInfo)) Implements IMediaSr.ReadMediaItemPreviousVersions
		Try
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			' Both extra arguments are Nothing here, and the database's result object is passed
			' straight back.
			Return currentConnection.MyriadDatabase.Media.ReadMediaItemPreviousVersions(mediaId, Nothing, Nothing)
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New ObjectResult(Of List(Of MyriadMedia.DeletedItemInfo))(ex)
		End Try
	End Function

	Public Function ReadMediaRangeForId(ByVal mediaId As Integer) As ObjectResult(Of MediaRange) Implements IMediaSr.ReadMediaRangeForId
		Try
			Dim currentConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			currentConnection.UpdateMessageReceivedDate()

			' The range lookup is logged with the media id before it is read.
			currentConnection.AddToLog(String.Format(Global.GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources.ReadMediaRangeForItemValueText, mediaId), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Normal)

			Dim oRange As MediaRange = currentConnection.MyriadDatabase.Media.ReadMediaRangeForId(mediaId)
			Return New ObjectResult(Of MediaRange)(oRange)
		Catch ex As Exception
			___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
			Return New ObjectResult(Of MediaRange)(ex)
		End Try
	End Function

	Public Function GetMediaPeakFileDownloadPath(ByVal mediaId As Integer) As StringResult Implements IMediaSr.GetMediaPeakFileDownloadPath
		' Builds a relative API URL only, with no connection lookup, activity stamp or database
		' call. For example, mediaId 42 gives "/api/Media/DownloadMediaPeakFile?mediaId=42".
		Return New StringResult(String.Format("/api/Media/DownloadMediaPeakFile?mediaId={0}", mediaId))
	End Function

#End Region

End Class
