' Reads and writes a station's deck shift settings for media categories for a remote session. Both
' methods find the session from the connection id, stamp its last-received time, then check in
' order for remote schedule management, the Schedule Pro station feature, a logged-in user and the
' media-scheduling permission. The first check that fails sets a fail message and returns at once.
' An inner Try wraps database errors in a RemoteException, which the outer Catch logs and turns
' into a failed result; Finally logs the exit on every path.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks.TaskJobBase.TaskTypeEnum


Partial Public Class ConnectionSr

#Region "Schedule"

#Region "General Settings"

	Public Async Function ReadDeckShifts(itemType As MediaItemTypes?, categoryNumber As Integer?, shiftType As ShiftTypeEnum?) As Task(Of ObjectResult(Of List(Of CategoryDeckShifts))) Implements IScheduleSr.ReadDeckShiftsSr
		_logger.Debug($"itemType: {itemType}")

		' Created up front so each early return carries only a FailMessage and leaves Result
		' unset.
		Dim result As New ObjectResult(Of List(Of CategoryDeckShifts))

		Try
			Dim remote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			remote.UpdateMessageReceivedDate()

			If (remote.CanRemoteManageSchedule = False) Then
				_logger.Append("Does not have Manage Schedule feature")
				result.FailMessage = StationNotEnabledForRemoteScheduleManagementText
				Return result
			End If

			' This check awaits a database query on each call and runs only after the cheaper
			' session flag has passed.
			If ((Await remote.MyriadDatabase.IsStationFeatureEnabledAsync(remote.StationId, EnablerCodeFeaturesFlags.ScheduleProFeature)) = False) Then
				_logger.Append("Does not have Schedule Pro feature")
				result.FailMessage = ThisStationNotScheduleProEnabledText
				Return result
			End If

			' The null-conditional chain treats a missing user, missing permissions or a missing
			' Log the same way, as not logged in. It also ensures the dereferences in the next
			' check cannot hit Nothing.
			If (remote.MyriadUser?.MyriadPermissions?.Log Is Nothing) Then
				_logger.Append("Not logged in")
				result.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText
				Return result
			End If

			If (remote.MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling) = False Then
				_logger.Append("Doesn't have CanSetMediaItemScheduling permissions")
				result.FailMessage = DontHavePermissionsToEditMediaItemSchedulingInfoCannotReadDeckShiftInfoText
				Return result
			End If

			Try
				' A null itemType or categoryNumber formats as empty text in the log entry.
				remote.AddToLog(String.Format(ShuffleValueCategoryMediaDeckText, itemType, categoryNumber), AppLogItemStruct.SourceTypeEnum.Computer, RemoteLogging.LoggingLevelEnum.Standard)

				' The nullable filters are passed on as given, so ReadDeckShiftsAsync decides how
				' a Nothing filter narrows the read.
				result.Result = Await remote.MyriadDatabase.ScheduleStorage.ReadDeckShiftsAsync(remote.StationId, itemType, categoryNumber, shiftType, True)


			Catch ex As Exception
				Throw New MyriadRemote6.Core.RemoteException(ex)
			End Try


		Catch ex As Exception
			_logger.ReportError(Nothing, "couldn't find connection", ex)
			' A new result built from the exception replaces result, so nothing set on it earlier
			' is returned.
			Return New ObjectResult(Of List(Of CategoryDeckShifts))(ex)

		Finally
			_logger.ExitMethod()

		End Try

		Return result

	End Function

	Public Async Function WriteDeckShifts(shifts As CategoryDeckShifts, silentMode As Boolean) As Task(Of BooleanResult) Implements IScheduleSr.WriteDeckShifts

		Dim result As New BooleanResult

		Try
			Dim remote = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			remote.UpdateMessageReceivedDate()

			If (remote.CanRemoteManageSchedule = False) Then
				_logger.Append("Does not have Manage Schedule feature")
				result.FailMessage = StationNotEnabledForRemoteScheduleManagementText
				Return result
			End If

			If ((Await remote.MyriadDatabase.IsStationFeatureEnabledAsync(remote.StationId, EnablerCodeFeaturesFlags.ScheduleProFeature)) = False) Then
				_logger.Append("Does not have Schedule Pro feature")
				result.FailMessage = ThisStationNotScheduleProEnabledText
				Return result
			End If

			If (remote.MyriadUser?.MyriadPermissions?.Log Is Nothing) Then
				_logger.Append("Not logged in")
				result.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText
				Return result
			End If

			If (remote.MyriadUser.MyriadPermissions.General.CanSetMediaItemScheduling) = False Then
				_logger.Append("Doesn't have CanSetMediaItemScheduling permissions")
				result.FailMessage = DontHavePermissionsToEditMediaItemsSchedulingInfoCannotChangeAutomaticDeckKicksShufflesText
				Return result
			End If

			Try
				remote.AddToLog(WritingDeckShiftsText)
				' The storage call's Boolean becomes the result, and a thrown error goes through
				' the RemoteException wrap below.
				result.Result = Await remote.MyriadDatabase.ScheduleStorage.WriteDeckShiftsAsync(shifts, True)

			Catch ex As Exception
				Throw New MyriadRemote6.Core.RemoteException(ex)
			End Try


		Catch ex As Exception
			_logger.ReportError(Nothing, "couldn't find connection", ex)
			Return New BooleanResult(ex)

		Finally
			_logger.ExitMethod()

		End Try

		Return result

	End Function

#End Region

#End Region

End Class
