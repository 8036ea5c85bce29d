Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports Microsoft.AspNet.SignalR
Imports System.Threading.Tasks
Imports System.Web.Http
Imports GaldeLio.MyriadDatabaseCore6

Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)
	Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr,
INewsSr6, IOcpSr, IPlayHistorySr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr,
MyriadTasks.ITasksSr, IConnectionSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr

#Region "Log file reading"
	''' <summary>
	''' Returns the parsed entries of one log file in the database's log folder, such as a name
	''' listed by ReadAvailableOCPStationLogs. There is no station parameter, so the station check
	''' uses only this connection's station. Each failed check returns Nothing with a message
	''' instead of throwing.
	''' </summary>
	Public Async Function ReadOCPStationLogItems(ByVal logName As String) As Task(Of ObjectResult(Of List(Of GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct))) Implements IOcpSr.ReadOCPStationLogItems
#If DEBUG Then
		BrDebug.EnterMethod("")
#End If
		Await Task.CompletedTask
		Try
			Dim SignalRConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			SignalRConnection.UpdateMessageReceivedDate()

			If SignalRConnection.StationId < 0 Then
				BrDebug.Append(My.Resources.DatabaseResources.NoStationSelectedText)
				Return New ObjectResult(Of List(Of GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct))(Nothing, My.Resources.DatabaseResources.NoStationSelectedText)
			End If

			If Not SignalRConnection.CanRemoteManageOcp Then
				BrDebug.Append("Does not have CanRemoteManageOcp feature")
				Return New ObjectResult(Of List(Of GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct))(Nothing, My.Resources.RESStringResources.StationNotEnabledForRemoteOCPManagementText)
			End If

			If SignalRConnection.DirectoryDatabase Is Nothing OrElse SignalRConnection.MyriadUser?.DirectoryPermissions Is Nothing Then
				BrDebug.Append("Not logged in")
				Return New ObjectResult(Of List(Of GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct))(Nothing, GeneralResources.NotLoggedInText)
			End If

			SignalRConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.ReadingAvailableOCPLogFilesFromValueText, logName))
			Try
				' A name that resolves outside the log folder makes GetPathInsideFolder throw. A
				' missing database also throws here. Both are logged by the handler below and
				' returned as a failed result.
				Dim LogItems = AppLog.ReadLogItems(GetPathInsideFolder(SignalRConnection.MyriadDatabase.FileLocations.GetLogPath(), logName), True)
				Return New ObjectResult(Of List(Of GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct))(LogItems)
			Catch ex As Exception
				SignalRConnection.AddToLog(String.Format(My.Resources.PlayoutStringResources.FailedToReadOCPLogItemsValueText, ex.ToString()), AppLogItemStruct.SourceTypeEnum.Transient, RemoteLogging.LoggingLevelEnum.Error)
				Return New ObjectResult(Of List(Of GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct))(ex)
			End Try
		Catch ex As Exception
			' This handles failures outside the inner Try, including a failed connection lookup or
			' UpdateMessageReceivedDate.
			BrDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
			Return New ObjectResult(Of List(Of GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct))(ex)
		Finally
#If DEBUG Then
			' This pairs with the EnterMethod above, and both are compiled only in DEBUG builds.
			BrDebug.ExitMethod()
#End If
		End Try
	End Function

	''' <summary>
	''' Returns the full path of fileName only when it lies strictly inside baseFolder, and
	''' otherwise throws. An empty or Nothing baseFolder means the current directory. If fileName is
	''' absolute, Combine returns it unchanged, so it is still checked. For example, with base
	''' "C:\Logs", the name "..\x.log" resolves to "C:\x.log" and throws.
	''' </summary>
	Private Shared Function GetPathInsideFolder(ByVal baseFolder As String, ByVal fileName As String) As String
		Dim basePath = IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
		Dim fullPath = IO.Path.GetFullPath(IO.Path.Combine(basePath, fileName))
		' Trailing separators of either kind are trimmed and one is added back, so "C:\Logs" and
		' "C:\Logs\" give the same prefix. A sibling folder such as "C:\LogsOld" fails the check.
		' An empty fileName resolves to the folder itself, which lacks the separator, so it
		' throws.
		Dim prefix = basePath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
		If Not fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
			Throw New UnauthorizedAccessException("The log file is not inside the log folder.")
		End If
		Return fullPath
	End Function
#End Region


End Class
