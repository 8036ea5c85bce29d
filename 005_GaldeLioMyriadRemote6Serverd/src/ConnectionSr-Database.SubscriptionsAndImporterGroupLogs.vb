' Lets a remote admin client write notification subscriptions and browse importer-group log files.
' Each hub method finds the caller's RemoteConnection from the SignalR connection id and refreshes
' its last-message date. It then runs a chain of guard checks, each returning a failed result with
' a message, before doing the work and writing to the connection's log. Unexpected exceptions are
' reported and returned as failed results rather than thrown to the client.
' ReadAvailableImporterGroupLogs returns bare file names, and ReadImporterGroupLogItems takes such
' a name back and checks that it resolves inside the group's log folder before reading it.
Imports System.IO
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadDatabaseCore6.SharedSettings
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6

''' <summary>
''' SignalR connection to send info to and receive commands from the remote admin system.
''' </summary>
Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)

#Region "Notification"

	''' <summary>
	''' Push one or more notification categories to the database for the given class
	''' </summary>
	Public Async Function WriteNotificationSubscriptions(notificationClass As NotificationClassEnum, items As List(Of Subscription)) As Task(Of BooleanResult) Implements MyriadPlayoutCore6.ICredentialsSr.WriteNotificationSubscriptions

		Try
			' Do ... Loop Until True runs the body exactly once, and every path inside returns, so
			' the loop only serves as a block.
			Do
				___BRDebug.EnterMethod2(DebugMode.Sequence)
				Try
					' A null list is rejected before the connection is looked up, so nothing is
					' logged and the message date is not refreshed.
					If items Is Nothing Then
						Return New BooleanResult With {
							.FailMessage = My.Resources.PlayoutStringResources.NoNotificationSubscriptionsWereSuppliedText
						}
					End If

					' If no connection is returned, the member access below throws, and the outer
					' Catch reports it with the could-not-find-connection message.
					Dim remote As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
					With remote
						' The date is refreshed before any check, so rejected calls still update
						' it.
						.UpdateMessageReceivedDate()
						' Checks run in the order feature, login, then permission, and only the
						' feature rejection is written to the remote log.
						If .CanRemoteAdminister = False Then
							remote.AddToLog(My.Resources.PlayoutStringResources.RejectedWriteNotificationChannelsRemoteAdminNotEnabledText, AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Important)
							Return New BooleanResult(False, My.Resources.RemoteResources.RemoteAdminFeaturesNotEnabledErrorText)
						End If
						' Check if logged in
						If .MyriadUser?.MyriadPermissions?.General Is Nothing Then
							' The null-conditional chain treats a missing user, missing
							' permissions or missing General permissions all as not logged in.
							Return New BooleanResult With {
								.FailMessage = My.Resources.GeneralResources.NotLoggedInText
							}
						End If
						' Check for relevant permissions
						If .MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
							Dim debugInfo As String = "Doesn't have CanEditDatabaseSettings permissions"
							___BRDebug.Append(debugInfo)
							Return New BooleanResult(False, My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
						End If
						' Write the settings
						Dim result As Boolean = Await .MyriadDatabase.NotificationManager.Storage.WriteSubscriptionsAsync(notificationClass, items, True)
						' Success and failure are both logged at Important level, and the boolean
						' is passed straight back to the caller.
						If result = True Then
							remote.AddToLog(My.Resources.PlayoutStringResources.WrittenNotificationChannelsText, AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Important)
						Else
							remote.AddToLog(My.Resources.PlayoutStringResources.FailedToWriteNotificationChannelsText, AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Important)
						End If
						___BRDebug.Append2(___BRDebug.DebugMode, $"Result {result.ToString}")
						Return New BooleanResult(result)
					End With
				Catch ex As Exception
					___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
					Return New BooleanResult(ex)
				Finally
					' Runs on every return and exception, so each EnterMethod2 is matched by an
					' ExitMethod2.
					___BRDebug.ExitMethod2(DebugMode.Sequence)
				End Try
			Loop Until True

		Finally
		End Try

	End Function

#End Region

#Region "Importer groups"

#Region "Logging"

	''' <summary>
	''' Returns only the file names of the current and archived logs in the group's log folder, for
	''' use as logName in ReadImporterGroupLogItems.
	''' </summary>
	Public Async Function ReadAvailableImporterGroupLogs(groupReference As Integer) As Task(Of ObjectResult(Of List(Of String))) Implements IImporterGroupsSr.ReadAvailableImporterGroupLogs

		Try
			Do
				___BRDebug.EnterMethod2(DebugMode.Sequence)
				Try
					Dim remote As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
					remote.UpdateMessageReceivedDate()
					' A negative station id means no station is selected, and this is checked
					' before the feature and login checks.
					If remote.StationId < 0 Then
						' Awaiting an already completed task returns at once; it gives the Async
						' function an Await without changing the flow.
						Await Task.CompletedTask
						Dim debugInfo As String = My.Resources.DatabaseResources.NoStationSelectedText
						___BRDebug.Append(debugInfo)
						Return New ObjectResult(Of List(Of String))(Nothing, My.Resources.DatabaseResources.NoStationSelectedText)
					End If
					If remote.CanRemoteManageImporterGroups = False Then
						Dim debugInfo As String = "Does not have CanRemoteManageImporterGroups feature"
						___BRDebug.Append(debugInfo)
						Return New ObjectResult(Of List(Of String))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteImporterGroupManagementText)
					End If
					' Login here also requires a directory database and directory permissions,
					' which is stricter than the notification write.
					If remote.DirectoryDatabase Is Nothing OrElse remote.MyriadUser?.DirectoryPermissions Is Nothing OrElse remote.MyriadUser.MyriadPermissions?.General Is Nothing Then
						Dim debugInfo As String = "Not logged in"
						___BRDebug.Append(debugInfo)
						Return New ObjectResult(Of List(Of String))(Nothing, My.Resources.GeneralResources.NotLoggedInText)
					End If
					' Check for relevant permissions
					If remote.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
						Dim debugInfo As String = "Doesn't have CanEditDatabaseSettings permissions"
						___BRDebug.Append(debugInfo)
						Return New ObjectResult(Of List(Of String))(Nothing, My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
					End If

					' Logged at Verbose level, with the group number filled into the message.
					remote.AddToLog(String.Format(My.Resources.PlayoutStringResources.ReadingAvailableImporterGroupLogFilesForGroupValueText, groupReference), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Verbose)
					' The inner Try keeps file errors, which are logged to the remote log at
					' Important level, apart from connection errors caught by the outer Try.
					Try
						' The folder is built from the general log path and the group reference,
						' and the flags are combined with Or to include both current and archived
						' files.
						Dim fileList As List(Of String) = AppLog.GetAllFiles(GaldeLio.MyriadDatabaseCore6.ImporterGroups.ImporterGroup.GetLogPath(remote.MyriadDatabase.FileLocations.GetLogPath(FileLocationsClass.LogPathTypeEnum.General), groupReference), Nothing, AppLog.FileFlags.IncludeCurrent Or AppLog.FileFlags.IncludeArchived, Nothing)
						Dim logFiles As New List(Of String)
						' A Nothing list becomes an empty list, so the client gets success with no
						' names.
						If fileList IsNot Nothing Then
							For Each File As String In fileList
								' Strips the folder, so a path such as ...\Group5\a.log is
								' returned as a.log.
								logFiles.Add(Path.GetFileName(File))
							Next
						End If
						Return New ObjectResult(Of List(Of String))(logFiles)
					Catch ex2 As Exception
						remote.AddToLog(String.Format(My.Resources.PlayoutStringResources.FailedToReadImporterGroupsLogItemsValueText, ex2.ToString), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Important)
						Return New ObjectResult(Of List(Of String))(ex2)
					End Try
				Catch ex As Exception
					___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
					Return New ObjectResult(Of List(Of String))(ex)
				Finally
					___BRDebug.ExitMethod2(DebugMode.Sequence)
				End Try
			Loop Until True

		Finally
		End Try

	End Function

	''' <summary>
	''' Reads the items of one named log file from the group's log folder.
	''' </summary>
	Public Async Function ReadImporterGroupLogItems(groupReference As Integer, logName As String) As Task(Of ObjectResult(Of List(Of AppLogItemStruct))) Implements IImporterGroupsSr.ReadImporterGroupLogItems

		Try
			Do
				___BRDebug.EnterMethod2(DebugMode.Sequence)
				Try
					Dim remote As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
					remote.UpdateMessageReceivedDate()
					If remote.StationId < 0 Then
						Await Task.CompletedTask
						Dim debugInfo As String = My.Resources.DatabaseResources.NoStationSelectedText
						___BRDebug.Append(debugInfo)
						Return New ObjectResult(Of List(Of AppLogItemStruct))(Nothing, My.Resources.DatabaseResources.NoStationSelectedText)
					End If
					If remote.CanRemoteManageImporterGroups = False Then
						Dim debugInfo As String = "Does not have CanRemoteManageImporterGroups feature"
						___BRDebug.Append(debugInfo)
						Return New ObjectResult(Of List(Of AppLogItemStruct))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteImporterGroupManagementText)
					End If
					If remote.DirectoryDatabase Is Nothing OrElse remote.MyriadUser?.DirectoryPermissions Is Nothing OrElse remote.MyriadUser.MyriadPermissions?.General Is Nothing Then
						Dim debugInfo As String = "Not logged in"
						___BRDebug.Append(debugInfo)
						Return New ObjectResult(Of List(Of AppLogItemStruct))(Nothing, My.Resources.GeneralResources.NotLoggedInText)
					End If
					' Check for relevant permissions
					If remote.MyriadUser.MyriadPermissions.General.CanEditDatabaseSettings = False Then
						Dim debugInfo As String = "Doesn't have CanEditDatabaseSettings permissions"
						___BRDebug.Append(debugInfo)
						Return New ObjectResult(Of List(Of AppLogItemStruct))(Nothing, My.Resources.PlayoutStringResources.DontHaveTheCorrectPermissionsToEditDatabaseSettingsText)
					End If

					remote.AddToLog(String.Format(My.Resources.PlayoutStringResources.ReadingImporterGroupLogItemsFromValueText, logName), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Verbose)
					Try
						Dim logFolder As String = GaldeLio.MyriadDatabaseCore6.ImporterGroups.ImporterGroup.GetLogPath(remote.MyriadDatabase.FileLocations.GetLogPath(FileLocationsClass.LogPathTypeEnum.General), groupReference)
						' Path.Combine returns logName alone if it is rooted and keeps any ..
						' segments, so the combined path is checked before use.
						Dim logFile As String = Path.Combine(logFolder, logName)
						' Throwing inside the inner Try means a bad name is logged and returned as
						' a failed result, like any other read error.
						If IsImporterGroupLogPathInFolder(logFile, logFolder) = False Then
							Throw New ArgumentException("The log name does not refer to a file in the importer group log folder.", NameOf(logName))
						End If
						Dim logItems As List(Of AppLogItemStruct) = AppLog.ReadLogItems(logFile, True)
						Return New ObjectResult(Of List(Of AppLogItemStruct))(logItems)
					Catch ex2 As Exception
						remote.AddToLog(String.Format(My.Resources.PlayoutStringResources.FailedToReadImporterGroupsLogItemsValueText, ex2.ToString), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Important)
						Return New ObjectResult(Of List(Of AppLogItemStruct))(ex2)
					End Try
				Catch ex As Exception
					___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
					Return New ObjectResult(Of List(Of AppLogItemStruct))(ex)
				Finally
					___BRDebug.ExitMethod2(DebugMode.Sequence)
				End Try
			Loop Until True

		Finally
		End Try

	End Function

	''' <summary>
	''' Normalises both paths with GetFullPath, then requires the file path to start with the folder
	''' plus a trailing separator. An empty folder falls back to the current directory. The
	''' comparison ignores case.
	''' </summary>
	Private Shared Function IsImporterGroupLogPathInFolder(filePath As String, folder As String) As Boolean
		Dim fullFolder As String = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
		' Without the trailing separator, folder ...\L\12 would wrongly match ...\L\123\a.log.
		If fullFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) = False Then
			fullFolder &= Path.DirectorySeparatorChar
		End If
		Dim fullPath As String = Path.GetFullPath(filePath)
		' For example, with folder D:\L\7, the logName ..\8\x.log resolves to D:\L\8\x.log, which
		' does not start with D:\L\7\ and is rejected. An empty logName resolves to D:\L\7, which
		' is shorter than D:\L\7\ and also fails. The length test rejects a path equal to the
		' folder itself.
		Return fullPath.StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase) AndAlso fullPath.Length > fullFolder.Length
	End Function

#End Region

#End Region

End Class
