' Serves SignalR client requests for background task information from the shared task manager of
' RemoteEditEngine.Current. Each method follows the same path: find the caller's RemoteConnection
' from the SignalR connection id, record that a message arrived, check that the caller is logged
' in, then query the task manager. Results and failures both travel back wrapped in an
' ObjectResult, so the client receives a value, a message with no value, or an exception. Seeing
' tasks that belong to other contacts requires the CanEditDatabaseSettings permission.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)
	Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr, IPlayoutManager,
			   IReportsSr, IAnalysisSr, ISessionSr, IStationSr, MyriadTasks.ITasksSr, IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr,
			   MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr


#Region "Tasks"

	''' <summary>
	''' Returns a small status snapshot for one task, copying only its progress, status and result
	''' rather than handing back the task object itself.
	''' </summary>
	Public Async Function GetTaskStatus(taskGuid As System.Guid) As Task(Of ObjectResult(Of MyriadTaskStatus)) Implements IConnectionSr.GetTaskStatus
		Using BRDebugSub(5)
			' Nothing here is awaited; this keeps the Async signature the interface requires while
			' the body runs synchronously.
			Await Task.CompletedTask

			Try
				' An unknown session id, or any later failure, lands in the Catch below.
				Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

				rc.UpdateMessageReceivedDate()

				' Being logged in means having both a directory database and a Contact with
				' directory permissions; a Nothing user stays Nothing through CType and the ?.
				' access, so it counts as not logged in.
				If rc.DirectoryDatabase Is Nothing OrElse CType(rc.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
					BRDebug.Append("Not logged in")
					Return New ObjectResult(Of MyriadTaskStatus)(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
				End If

				Dim t As MyriadTaskBase = RemoteEditEngine.Current.TaskManager.GetTaskByGuid(taskGuid)

				If t Is Nothing Then
					' When the task manager no longer holds the guid, the final status kept in the
					' memory cache is used, so a client polling a finished task can still read its
					' outcome.
					Dim status = RemoteEditEngine.Current.TaskManager.GetFinalTaskStatusFromMemoryCache(taskGuid)
					If status IsNot Nothing Then Return New ObjectResult(Of MyriadTaskStatus)(status)

					' Found neither live nor in the cache, the result carries no value and the
					' not-found message.
					Return New ObjectResult(Of MyriadTaskStatus)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.TaskNotFoundErrrorText)
				End If

				Return New ObjectResult(Of MyriadTaskStatus)(New MyriadTaskStatus With {
														 .Progress = t.Progress,
														 .Status = t.Status,
														 .TaskResult = t.TaskResult
														 })

			Catch ex As Exception
				' The same connection-not-found text is reported for every exception, whatever its
				' cause.
				BRReportError(Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				Return New ObjectResult(Of MyriadTaskStatus)(ex)
			End Try
		End Using
	End Function

	Public Async Function GetMyTasks() As Task(Of ObjectResult(Of List(Of MyriadTaskBase))) Implements IConnectionSr.GetMyTasks
		Using BRDebugSub(5)
			Await Task.CompletedTask

			Try
				Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

				rc.UpdateMessageReceivedDate()

				If rc.DirectoryDatabase Is Nothing OrElse CType(rc.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
					BRDebug.Append("Not logged in")
					Return New ObjectResult(Of List(Of MyriadTaskBase))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
				End If

				' Uses the caller's own Contact reference, so no extra permission is needed.
				Return New ObjectResult(Of List(Of MyriadTaskBase))(RemoteEditEngine.Current.TaskManager.GetTasksByContactReference(CType(rc.MyriadUser, Contact).Reference))
			Catch ex As Exception
				BRReportError(Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				Return New ObjectResult(Of List(Of MyriadTaskBase))(ex)
			End Try
		End Using
	End Function

	Public Async Function GetTasksByContactReference(contactReference As Integer) As Task(Of ObjectResult(Of List(Of MyriadTaskBase))) Implements IConnectionSr.GetTasksByContactReference
		Using BRDebugSub(5)
			Await Task.CompletedTask

			Try
				Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

				rc.UpdateMessageReceivedDate()

				If rc.DirectoryDatabase Is Nothing OrElse CType(rc.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
					BRDebug.Append("Not logged in")
					Return New ObjectResult(Of List(Of MyriadTaskBase))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
				End If

				' Example: a caller with reference 12 who asks for 12 skips this check, while
				' asking for 15 without CanEditDatabaseSettings returns the permission message and
				' no list.
				If contactReference <> CType(rc.MyriadUser, Contact).Reference Then
					' Only see other users tasks if we have Edit Database Settings
					If rc.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then Return New ObjectResult(Of List(Of MyriadTaskBase))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CanOnlySeeOtherUsersTasksIfHaveEditDatabaseSettingsPermissionText)
				End If

				Return New ObjectResult(Of List(Of MyriadTaskBase))(RemoteEditEngine.Current.TaskManager.GetTasksByContactReference(contactReference))
			Catch ex As Exception
				BRReportError(Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				Return New ObjectResult(Of List(Of MyriadTaskBase))(ex)
			End Try
		End Using
	End Function

	Public Async Function GetAllTasks() As Task(Of ObjectResult(Of List(Of MyriadTaskBase))) Implements IConnectionSr.GetAllTasks
		Using BRDebugSub(5)
			Await Task.CompletedTask

			Try
				Dim rc As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

				rc.UpdateMessageReceivedDate()

				If rc.DirectoryDatabase Is Nothing OrElse CType(rc.MyriadUser, Contact)?.DirectoryPermissions Is Nothing Then
					BRDebug.Append("Not logged in")
					Return New ObjectResult(Of List(Of MyriadTaskBase))(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
				End If

				' Unlike the per-contact query, this permission is needed here even when the
				' caller only has tasks of their own.
				If rc.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then Return New ObjectResult(Of List(Of MyriadTaskBase))(Nothing, MyriadDatabaseCore6.My.Resources.TaskResources.YouCanOnlySeeOtherUsersTasksYouHaveEditDatabaseSettingsPermissionText)

				Return New ObjectResult(Of List(Of MyriadTaskBase))(RemoteEditEngine.Current.TaskManager.GetAllTasks())
			Catch ex As Exception
				BRReportError(Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				Return New ObjectResult(Of List(Of MyriadTaskBase))(ex)
			End Try
		End Using
	End Function

#End Region

End Class
