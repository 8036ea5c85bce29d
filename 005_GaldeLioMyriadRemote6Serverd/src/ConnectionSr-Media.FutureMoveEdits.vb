' Implements the hub calls that let a remote client create, delete or change the status of
' scheduled future moves for media items. Each call finds the caller's RemoteConnection from the
' SignalR connection id and records that a message arrived. It then runs the same chain of gates:
' logged in, station enabled for remote schedule management, the user's scheduling permission, and
' edit rights on the specific media item. After passing the gates it writes an audit entry and
' hands the work to the connection's database Media API. Refusals and exceptions come back to the
' client as result objects with a fail message or error code instead of as hub exceptions.
#Region "Imports"

Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.FutureMoves
Imports GaldeLio.MyriadDatabaseCore6.LockedBy
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Exceptions
Imports Microsoft.AspNet.SignalR

#End Region

Partial Public Class ConnectionSr
Inherits Hub(Of ICallbackSr)
Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, INewsSr, INewsSr6, IOcpSr,
	IPlayHistorySr, IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, ITasksSr, IConnectionSr, IDirectorySr,
	IImporterGroupsSr, ILogSr, IMediaSr, IScheduleSr, ISecuritySr


#Region "Write functions"

	' #Desciption Writes a future move to the database asynchronously
	' ###Parameters
	' #Param futureMove - (Required) the future move
	Public Async Function WriteNewMediaItemFutureMove(futureMove As MediaItemFutureMove) _
	 As Task(Of IntegerResult) _
	 Implements IMediaSr.WriteNewMediaItemFutureMove
		' Everything from the connection lookup onward sits inside the Try, so a failure at any
		' step reaches the client as an IntegerResult carrying an error code.
		Try
			Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()
			' A missing user, permission set or Log permission all collapse to Nothing through the
			' null-conditional chain, and each of them is treated as not logged in.
			If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
				Log("Not logged in")
				Return New IntegerResult With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
			End If

			' This is a station-level feature check, separate from the user's own permissions
			' tested next.
			If connection.CanRemoteManageSchedule = False Then
				Log("Does not have Manage Schedule feature")
				Return New IntegerResult With _
				 {.FailMessage = Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
			End If

			' Only an explicit False rejects here. If General is Nothing, the comparison yields
			' Nothing, which If treats as not true, so the request carries on to the per-item
			' check.
			If connection.MyriadUser?.MyriadPermissions?.General?.CanSetMediaItemScheduling = False Then
				Log("Doesn't have CanSetMediaItemScheduling permissions")
				Return New IntegerResult With _
				{.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.YouDontHaveCorrectPermissionsToEditMediaItemsSchedulingInformationSoCannotSetFutureMovesText}
			End If

			' Edit rights are checked for the specific media item the move targets. The refusal is
			' written to the connection's log as a Warning, and the client gets a generic
			' no-permission message built from the media id.
			If DbCoreShared.CanEditMediaItem(futureMove.MediaId, connection.MyriadUser, True) = False Then
				connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources _
												   .RejectedWriteFutureMoveForMedia0UserDoesNotHavePermissionsToWriteToThisItemText,
												  futureMove.MediaId),
									AppLogItemStruct.SourceTypeEnum.User,
									RemoteLogging.LoggingLevelEnum.Warning)

				Return New IntegerResult With
				{
				.FailMessage = String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources _
											  .NoPermissionsToSaveTheMediaItemValueText, futureMove.MediaId)
				}
			End If

			' The audit entry is written before the database call, so it appears even if the write
			' that follows fails or throws.
			connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources _
											   .WriteNewFutureMoveForMediaItemText, futureMove.MediaId),
								AppLogItemStruct.SourceTypeEnum.User,
								RemoteLogging.LoggingLevelEnum.Default)

			' The database result is returned unchanged, so its value and any fail message pass
			' straight through to the client.
			Return Await connection.MyriadDatabase.Media.WriteNewMediaItemFutureMoveAsync(futureMove, True)
		Catch ex As Exception
			' ReportError produces the error code that is returned with the exception, so the
			' client gets a failed result rather than a faulted hub call.
			Dim errorCode As String = (ReportError("couldn't find connection", ex))
			Return New IntegerResult(errorCode, ex)
		End Try
	End Function
	' #Desciption Deletes a future move from the database asynchronously
	' ###Parameters
	' # Param reference - (Required) the future move to delete
	Public Async Function DeleteMediaItemFutureMove(reference As Integer) As Task(Of BooleanResult) _
	 Implements IMediaSr.DeleteMediaItemFutureMove
		' Uses the same gate sequence as the write, but returns BooleanResult.
		Try
			Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()
			If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
				Log("Not logged in")
				Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
			End If

			If connection.CanRemoteManageSchedule = False Then
				Log("Does not have Manage Schedule feature")
				Return New BooleanResult With _
				 {.FailMessage = Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
			End If

			If connection.MyriadUser?.MyriadPermissions?.General?.CanSetMediaItemScheduling = False Then
				Log("Doesn't have CanSetMediaItemScheduling permissions")
				Return New BooleanResult With _
				{.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.YouDontHaveCorrectPermissionsToEditMediaItemsSchedulingInformationSoCannotDeleteFutureMovesText}
			End If

			' The client sends only the reference, so the stored move is read first to learn its
			' media id for the per-item permission check. A missing wrapper and a missing Result
			' both yield Nothing.
			Dim futureMove As MediaItemFutureMove =
				(Await connection.MyriadDatabase.Media.ReadMediaItemFutureMoveAsync(reference))?.Result
			' A reference that does not match a stored move stops here with a not-found message,
			' before any permission check on a media item.
			If futureMove Is Nothing Then
				Log(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.FutureMoveNotFound0Text, reference))
				Return New BooleanResult With _
				{.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.FutureMoveCouldNotBeFoundText}
			End If

			If DbCoreShared.CanEditMediaItem(futureMove.MediaId, connection.MyriadUser, True) = False Then
				connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources _
												   .RejectedDeleteFutureMoveForMedia0UserDoesNotHavePermissionsToWriteToThisItemText,
												  futureMove.MediaId),
									AppLogItemStruct.SourceTypeEnum.User,
									RemoteLogging.LoggingLevelEnum.Warning)

				Return New BooleanResult With
				{
				.FailMessage = String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources _
											  .NoPermissionsToSaveTheMediaItemValueText, futureMove.MediaId)
				}
			End If

			connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources _
											   .DeleteFutureMoveForMediaItemText, reference, futureMove.MediaId),
								AppLogItemStruct.SourceTypeEnum.User,
								RemoteLogging.LoggingLevelEnum.Default)

			' Both the reference and the media id passed here come from the record that was just
			' read, not from client input.
			Return _
			 Await _
			 connection.MyriadDatabase.Media.DeleteMediaItemFutureMoveAsync(futureMove.Reference, futureMove.MediaId, True)
		Catch ex As Exception
			Dim errorCode As String = (ReportError("couldn't find connection", ex))
			Return New BooleanResult(errorCode, ex)
		End Try
	End Function
	' #Desciption Updates the status of an existing future move
	' ###Parameters
	' # Param reference - (Required) the future move to update
	' # Param status - (Required) the new status for the future move
	Public Async Function UpdateMediaItemFutureMoveStatus(reference As Integer, status As FutureMoveStatusEnum) _
	 As Task(Of BooleanResult) _
	 Implements IMediaSr.UpdateMediaItemFutureMoveStatus
		' Uses the same gate sequence and the same read-before-check as the delete.
		Try
			Dim connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			connection.UpdateMessageReceivedDate()
			If connection.MyriadUser?.MyriadPermissions?.Log Is Nothing Then
				Log("Not logged in")
				Return New BooleanResult With {.FailMessage = Localisation.My.Resources.GeneralResources.NotLoggedInText}
			End If

			If connection.CanRemoteManageSchedule = False Then
				Log("Does not have Manage Schedule feature")
				Return New BooleanResult With _
				 {.FailMessage = Core.My.Resources.RESStringResources.StationNotEnabledForRemoteScheduleManagementText}
			End If

			' As in the write, a Nothing General block does not trigger this rejection.
			If connection.MyriadUser?.MyriadPermissions?.General?.CanSetMediaItemScheduling = False Then
				Log("Doesn't have CanSetMediaItemScheduling permissions")
				Return New BooleanResult With _
				{.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.YouDontHaveCorrectPermissionsToEditMediaItemsSchedulingInformationSoCannotUpdateFutureMovesText}
			End If

			' The move is read only to obtain its media id for the permission check. The status
			' itself is updated by reference.
			Dim futureMove As MediaItemFutureMove =
				(Await connection.MyriadDatabase.Media.ReadMediaItemFutureMoveAsync(reference))?.Result
			If futureMove Is Nothing Then
				Log(String.Format("Future move not found '{0}'", reference))
				Return New BooleanResult With _
				{.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.FutureMoveCouldNotBeFoundText}
			End If

			If DbCoreShared.CanEditMediaItem(futureMove.MediaId, connection.MyriadUser, True) = False Then
				connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources _
												   .RejectedUpdateFutureMoveStatusForMedia0UserDoesNotHavePermissionsToWriteToThisItemText,
												  futureMove.MediaId),
									AppLogItemStruct.SourceTypeEnum.User,
									RemoteLogging.LoggingLevelEnum.Warning)

				Return New BooleanResult With
				{
				.FailMessage = String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources _
											  .NoPermissionsToSaveTheMediaItemValueText, futureMove.MediaId)
				}
			End If

			' The audit entry records the reference and media id but not the new status value.
			connection.AddToLog(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources _
											   .UpdateFutureMoveStatusForMediaItemText, reference, futureMove.MediaId),
								AppLogItemStruct.SourceTypeEnum.User,
								RemoteLogging.LoggingLevelEnum.Default)
			' This call is synchronous and is not awaited. Its BooleanResult is wrapped in the
			' Task by the Async function. The status value is passed on without being checked
			' here.
			Return connection.MyriadDatabase.Media.UpdateMediaItemFutureMoveStatus(reference, status)
		Catch ex As Exception
			Dim errorCode As String = (ReportError("couldn't find connection", ex))
			Return New BooleanResult(errorCode, ex)
		End Try
	End Function
#End Region

End Class
