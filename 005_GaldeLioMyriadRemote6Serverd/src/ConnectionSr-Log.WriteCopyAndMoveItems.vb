#If Not __MIDL__ Then
Imports System.Data.SqlClient
Imports System.Linq
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs

#End If

#If Not __MIDL__ Then
Partial Public Class ConnectionSr
	Inherits Hub(Of ICallbackSr)
	Implements IVoiceTracksSr
	Implements ICredentialsSr
	Implements IDatabaseSr
	Implements IFavouritesSr
	Implements News.INewsSr
	Implements INewsSr6
	Implements IOcpSr
	Implements IPlayHistorySr
	Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager
	Implements IReportsSr
	Implements IAnalysisSr
	Implements ISessionSr
	Implements IStationSr
	Implements MyriadTasks.ITasksSr
	Implements IConnectionSr
	Implements MyriadPlayoutCore6.Connections.RES.IDirectorySr
	Implements IImporterGroupsSr
	Implements MyriadPlayoutCore6.Connections.RES.ILogSr
	Implements MyriadPlayoutCore6.Connections.RES.IMediaSr
	Implements MyriadPlayoutCore6.Connections.RES.IScheduleSr
	Implements ISecuritySr



	''' <summary>
	''' Gets either the shared playout log, or the local copy of the log for the user's current station
	''' </summary>
	Private Function GetPlayoutLog(stationId As Integer?) As MyriadLog

		Dim LocalConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
		' Callers use the result without a check, so a missing connection surfaces as an
		' exception inside their Try block.
		If LocalConnection Is Nothing Then Return Nothing

		' Both null and -1 mean the caller's own station.
		If stationId Is Nothing OrElse stationId = -1 Then
			stationId = LocalConnection.StationId
		End If

		' Only the caller's own station uses the connection's local log. Any other station is
		' fetched from the database as the shared playout log.
		If stationId = LocalConnection.StationId Then
			Return LocalConnection.Log
		Else
			Return LocalConnection.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
		End If

	End Function

#Region "Write"

	''' <summary>
	'''     Writes a new item to the log at the end of the log
	''' </summary>
	''' <param name="logItem">The item itself</param>
	Public Function WriteNewLogItem(stationId As Integer, logItem As LogItem) As IntegerResult _
		Implements ILogSr.WriteNewLogItem
		Dim Params = New MyriadLog.WriteItemParams(logItem)
		' History is written for items added through this entry point.
		Params.InhibitWriteHistory = False
		Return WriteNewLogItemWithParams(stationId, Params)
	End Function

	Public Function WriteNewLogItemWithParams(stationId As Integer, params As MyriadLog.WriteItemParams) As IntegerResult _
		Implements ILogSr.WriteNewLogItemWithParams

		' Null params return a failure before any metrics are recorded or the connection is
		' looked up.
		If params Is Nothing Then
			Return New IntegerResult With
				{.FailMessage = My.Resources.DatabaseResources.NoParametersSuppliedText}
		End If

		Using New DebugMethod(Me, "stationId" & stationId)

			If params?.LogItem IsNot Nothing Then
				With params.LogItem
					' Duration is sent in milliseconds. For example, an item of 3 minutes 30
					' seconds records 210000.
					Dim properties = New Dictionary(Of String, String) From {{"itemType", .ItemType.ToString}}
					Dim metrics = New Dictionary(Of String, Double) From {{"itemDuration", .TotalLength.TotalMilliseconds}}
					_Metrics.TrackEvent("WriteNewLogItem", properties, metrics)
				End With
			End If
			Try
				' Any failure from here on, including no connection for this SignalR
				' connection id, lands in the Catch below.
				Dim LocalConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
				LocalConnection.UpdateMessageReceivedDate()
				LocalConnection.AddToLog(My.Resources.PlayoutStringResources.WritingNewLogItemText)

				' This overrides whatever the client sent, so sweepers written through this
				' path are never droppable or trimmable.
				If params.LogItem.ItemType = MyriadItemTypes.Sweeper Then
					params.LogItem.IsDroppable = False 'Sweepers should really not be droppable - if they are you'll leave gaps in barter campaigns
					params.LogItem.IsTrimmable = False
				End If

				Dim PlayoutLog = GetPlayoutLog(stationId)
				' This is forced on every call, whatever the client supplied.
				params.SilentMode = True
				Dim Result As Boolean
				Using DbConnection = LocalConnection.MyriadDatabase.GetNewDbConnection
					Result = PlayoutLog.WriteNewItem(DbConnection, Nothing, params)
				End Using

				' The reference is read after the write, so it is the one the log assigned.
				' Zero tells the client the write failed.
				Dim ReferenceResult = New IntegerResult(If(Result, params.LogItem.Reference, 0))

				Debug.Append($"Returning '{ReferenceResult.ToString}'")

				Return ReferenceResult
			Catch ex As Exception
				' Every exception is reported with this text, not only a missing connection.
				' The client gets 0 plus the exception.
				ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				Return New IntegerResult(0, ex)
			End Try

		End Using

	End Function

	''' <summary>
	'''   Writes an item to the log, updating the database and also the MEDB logs
	''' </summary>
	''' <param name="item">The item to write</param>
	Public Function WriteLogItem(stationId As Integer, item As LogItem) As BooleanResult _
		Implements ILogSr.WriteLogItem
		Dim Params = New MyriadLog.WriteItemParams(item)
		' The last-modified value is updated automatically for items written through this
		' entry point.
		Params.InhibitAutoUpdateLastModified = False
		Return WriteLogItemWithParams(stationId, Params)
	End Function

	Public Function WriteLogItemWithParams(stationId As Integer, params As MyriadLog.WriteItemParams) As BooleanResult _
		Implements ILogSr.WriteLogItemWithParams
		If params Is Nothing Then
			Return New BooleanResult With
				{.FailMessage = My.Resources.DatabaseResources.NoParametersSuppliedText}
		End If
		Using New DebugMethod(Me, "stationId" & stationId)
			If params?.LogItem IsNot Nothing Then
				With params?.LogItem
					Dim properties = New Dictionary(Of String, String) From {{"itemType", .ItemType.ToString}}
					Dim metrics = New Dictionary(Of String, Double) From {{"itemDuration", .TotalLength.TotalMilliseconds}}
					_Metrics.TrackEvent("WriteLogItem", properties, metrics)

				End With
			End If

			Try
				Dim LocalConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

				LocalConnection.UpdateMessageReceivedDate()
				LocalConnection.AddToLog(My.Resources.PlayoutStringResources.WritingLogItemText)

				Dim Result As Boolean
				Dim PlayoutLog = GetPlayoutLog(stationId)
				Using DbConnection = LocalConnection.MyriadDatabase.GetNewDbConnection
					params.SilentMode = True
					Result = PlayoutLog.WriteItem(DbConnection, Nothing, params)
					DbConnection.Close()
				End Using

				Return New BooleanResult(Result)

			Catch ex As Exception
				' As with new items, every exception is reported with this text, and the
				' client gets False plus the exception.
				ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				Return New BooleanResult(False, ex)
			End Try
		End Using

	End Function

#End Region

#Region "Move"

	''' <summary>
	'''   Gets an insert sequence to insert an item before the supplied item - which is used during a copy/move operation
	''' </summary>
	''' <param name="itemSequence">The sequence of the item we are operating upon</param>
	Public Function GetLogInsertSequenceBefore(stationId As Integer, itemSequence As LogItemSequence) As LogItemSequenceResult Implements ILogSr.GetLogInsertSequenceBefore
		Using New DebugMethod(Me, "stationId" & stationId)
			Try
				Dim LocalConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
				LocalConnection.UpdateMessageReceivedDate()

				Dim NextItemSequence As LogItemSequence = Nothing

				LocalConnection.AddToLog(My.Resources.PlayoutStringResources.GettingLogInsertSequenceText)

				' This is a nullable Boolean. It stays Nothing when the user or any permission
				' level is missing, and it is passed on unchanged.
				Dim CanMassEditLog = LocalConnection.MyriadUser?.MyriadPermissions?.Log?.CanMassEditLog
				NextItemSequence = GetPlayoutLog(stationId).GetInsertSequenceBefore(itemSequence, CanMassEditLog)

				Return New LogItemSequenceResult(NextItemSequence)

			Catch ex As Exception
				ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				' On failure the client gets an empty sequence rather than Nothing, plus the
				' exception.
				Return New LogItemSequenceResult(New LogItemSequence(), ex)
			End Try
		End Using

	End Function

	''' <summary>
	'''   Gets the last line in the log before the supplied line - including any barter lines (but not including
	'''   barter titles) so the item is inserted in the correct place
	''' </summary>
	''' <param name="prevItemSequence">
	'''   The sequence of the item we are operating upon. If null or blank, assume to be the start of the
	'''   log
	''' </param>
	''' <param name="postItemSequence">
	'''   The sequence value for the item we are copying or moving before. If null or blank, assume to be the
	'''   end of the log
	''' </param>
	Public Function GetLogSequenceBetween(stationId As Integer, prevItemSequence As LogItemSequence, postItemSequence As LogItemSequence) As LogItemSequenceResult Implements ILogSr.GetLogSequenceBetween
		Using New DebugMethod(Me, "stationId" & stationId)
			Try
				Dim LocalConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
				LocalConnection.UpdateMessageReceivedDate()

				Dim NextItemSequence As New LogItemSequence

				LocalConnection.AddToLog(My.Resources.PlayoutStringResources.GettingLogItemSequenceText)

				' The result replaces the sequence created above. Null or blank bounds mean
				' the start or end of the log.
				NextItemSequence = GetPlayoutLog(stationId).GetSequenceBetween(prevItemSequence, postItemSequence)

				Return New LogItemSequenceResult(NextItemSequence)

			Catch ex As Exception
				ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				Return New LogItemSequenceResult(New LogItemSequence(), ex)
			End Try
		End Using
	End Function

	''' <summary>
	'''   Gets the last line in the log before the supplied line - including any barter lines (but not including
	'''   barter titles) so the item is inserted in the correct place
	''' </summary>
	''' <param name="itemSequence">The sequence of the item we are operating upon</param>
	Public Function GetLogInsertSequenceAfter(stationId As Integer, itemSequence As LogItemSequence) As LogItemSequenceResult Implements ILogSr.GetLogInsertSequenceAfter
		Using New DebugMethod(Me, "stationId" & stationId)
			Try
				Dim LocalConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
				LocalConnection.UpdateMessageReceivedDate()

				Dim NextItemSequence As New LogItemSequence

				LocalConnection.AddToLog(My.Resources.PlayoutStringResources.GettingLogItemSequenceText)

				Dim CanMassEditLog = LocalConnection.MyriadUser?.MyriadPermissions?.Log?.CanMassEditLog
				NextItemSequence = GetPlayoutLog(stationId).GetInsertSequenceAfter(itemSequence, CanMassEditLog)

				Return New LogItemSequenceResult(NextItemSequence)

			Catch ex As Exception
				ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				Return New LogItemSequenceResult(New LogItemSequence(), ex)
			End Try
		End Using

	End Function

	''' <summary>
	'''   Copies an item in the log to another location
	''' </summary>
	''' <param name="sourceReference">The itemsequence reference to the item to copy. Must be unique</param>
	''' <param name="copyToBeforeSequence">The place to copy it. Broadcast status rules are applied</param>
	Public Function CopyLogItem(stationId As Integer, sourceReference As Integer, copyToBeforeSequence As LogItemSequence) As BooleanResult Implements ILogSr.CopyLogItem
		Using New DebugMethod(Me, "stationId" & stationId)
			Dim Watch = Stopwatch.StartNew()
			Dim Metrics = New Dictionary(Of String, Double)
			Try
				Dim LocalConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
				LocalConnection.UpdateMessageReceivedDate()

				LocalConnection.AddToLog(My.Resources.PlayoutStringResources.CopyingLogItemText)

				Dim Result As Boolean

				Dim CanMassEditLog = LocalConnection.MyriadUser?.MyriadPermissions?.Log?.CanMassEditLog

				Dim PlayoutLog = GetPlayoutLog(stationId)

				' Integer division converts the Double to Long first, so this rounds to whole
				' milliseconds (12.7 becomes 13). The timings all run from method start, so
				' this one includes the connection lookup and the log fetch.
				Metrics("preCopyMs") = Watch.Elapsed.TotalMilliseconds \ 1

				' The source is found by its reference, which must be unique in the log.
				Result = PlayoutLog.CopyItem(sourceReference, copyToBeforeSequence, CanMassEditLog)

				' Copy time is postCopyMs minus preCopyMs. For example, 40 and 190 mean the
				' copy itself took 150 ms.
				Metrics("postCopyMs") = Watch.Elapsed.TotalMilliseconds \ 1

				' This reads the same watch straight after postCopyMs, so the two values are
				' nearly always equal.
				Metrics("totalCopyDuration") = Watch.Elapsed.TotalMilliseconds \ 1

				_Metrics.TrackEvent("CopyLogItem", Nothing, Metrics)

				Return New BooleanResult(Result)

			Catch ex As Exception
				ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				Return New BooleanResult(False, ex)
			End Try
		End Using

	End Function

	''' <summary>
	'''   Moves an item in the log to another location
	''' </summary>
	''' <param name="itemSequence">The item itemsequence values to move</param>
	''' <param name="moveToBeforeSequence">The place to move it. Broadcast status rules are applied</param>
	''' <returns>The item's NEW sequence value. Will be the same as when the item was created for normal and barter slots</returns>
	Public Function MoveLogItem(stationId As Integer, itemSequence As LogItemSequence, moveToBeforeSequence As LogItemSequence) As LogItemSequenceResult Implements ILogSr.MoveLogItem
		Using New DebugMethod(Me, "stationId" & stationId)
			Dim Watch = Stopwatch.StartNew()
			Dim Metrics = New Dictionary(Of String, Double)
			Try
				Dim LocalConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
				LocalConnection.UpdateMessageReceivedDate()

				Dim NextItemSequence As New LogItemSequence

				LocalConnection.AddToLog(My.Resources.PlayoutStringResources.MovingLogItemText)

				Dim CanMassEditLog = LocalConnection.MyriadUser?.MyriadPermissions?.Log?.CanMassEditLog

				Dim PlayoutLog = GetPlayoutLog(stationId)


				' This is rounded to whole milliseconds and counted from method start, like
				' the copy timings. The move itself took postMoveMs minus preMoveMs.
				Metrics("preMoveMs") = Watch.Elapsed.TotalMilliseconds \ 1

				' The returned sequence is the item's position after the move.
				NextItemSequence = PlayoutLog.MoveLogItem(itemSequence, moveToBeforeSequence, CanMassEditLog)

				Metrics("postMoveMs") = Watch.Elapsed.TotalMilliseconds \ 1

				Metrics("totalMoveDuration") = Watch.Elapsed.TotalMilliseconds \ 1

				_Metrics.TrackEvent("MoveLogItem", Nothing, Metrics)

				Return New LogItemSequenceResult(NextItemSequence)

			Catch ex As Exception
				ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
				Return New LogItemSequenceResult(New LogItemSequence(), ex)
			End Try
		End Using

	End Function

#End Region

End Class

#End If
