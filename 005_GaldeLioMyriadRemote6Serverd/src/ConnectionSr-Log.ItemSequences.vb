' Exposes read-only queries over a station's playout log to SignalR clients, and every hub method
' follows the same fixed pattern. The caller's connection is looked up from the SignalR connection
' id and its message-received date is refreshed. A user-source, normal-level entry describing the
' request is added to that connection's log, and the query is handed to the playout log that
' GetPlayoutLog returns for the given station. Results go back wrapped in ObjectResult or
' LogItemSequenceResult, and any exception is reported and packed into the same wrapper instead of
' being thrown to the client. Every method pairs DebugMethod on entry with ExitMethod in a Finally
' block.
Imports Microsoft.AspNet.SignalR

Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Serverd.MyriadTasks

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IPlayoutManager

#Region "ILog Members"

#Region "Reports"

    ''' <summary>
    ''' Returns the hour-start item for hourDateTime from the station's playout log. The debug trace
    ''' joins label and value with no separator, so station 5 is traced as "stationId5".
    ''' </summary>
    Public Function ReadLogHourStartItemFromDate(stationId As Integer, hourDateTime As Date) As ObjectResult(Of ILog.HourStartItem) Implements ILogSr.ReadLogHourStartItemFromDate
        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogHourStartItemFromDate
        DebugMethod("stationId" & stationId)

        Try
            ' The connection has to be resolved first, because the timestamp refresh, the log
            ' entry and the station fallback in ReadLogLastSequence all act on it.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim hourStartItem As ILog.HourStartItem = Nothing

            ' The entry is written before the read, so the request is recorded even when the read
            ' below throws.
            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadLogStartItemForValueText, hourDateTime), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            hourStartItem = Me.GetPlayoutLog(stationId).ReadHourStartItem(hourDateTime, True)

            Return New ObjectResult(Of ILog.HourStartItem)(hourStartItem)

        Catch ex As Exception
            ' Any exception from any step, not only from the connection lookup, lands here and is
            ' reported with the same couldn't-find-connection text. The caller still gets a
            ' result, which carries the exception instead of an item.
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of ILog.HourStartItem)(ex)

        Finally
            ' Finally runs after the Return in both the Try and the Catch, so every exit from the
            ' method is paired with the DebugMethod call.
            ExitMethod(debugProc)

        End Try

    End Function

    ''' <summary>
    ''' Reads the item sequence identified by reference, and String.Format also inserts that
    ''' reference into the log text.
    ''' </summary>
    Public Function ReadLogItemSequence(stationId As Integer, reference As Integer) As LogItemSequenceResult Implements ILogSr.ReadLogItemSequence
        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogItemSequence
        DebugMethod("stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim sequence As New LogItemSequence

            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingLogItemSequenceFromValueText, reference), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            ' The LogItemSequence created above is replaced by whatever the playout log returns,
            ' and the result is built from the returned value.
            sequence = Me.GetPlayoutLog(stationId).ReadItemSequence(reference)

            Return New LogItemSequenceResult(sequence)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' On failure the result carries Nothing as the sequence together with the exception,
            ' so a client that reads the sequence from a failed call gets Nothing.
            Return New LogItemSequenceResult(Nothing, ex)

        Finally
            ExitMethod(debugProc)

        End Try

    End Function


    ''' <summary>
    ''' Reads the first sequence of the station's log. The log entry is fixed text with no formatted
    ''' value, because there is no position argument.
    ''' </summary>
    Public Function ReadLogFirstSequence(stationId As Integer) As LogItemSequenceResult Implements ILogSr.ReadLogFirstSequence
        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogFirstSequence
        DebugMethod("stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim sequence As New LogItemSequence

            connection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingLogFirstSequenceText, AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            sequence = Me.GetPlayoutLog(stationId).ReadFirstSequence()

            Return New LogItemSequenceResult(sequence)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New LogItemSequenceResult(Nothing, ex)

        Finally
            ExitMethod(debugProc)

        End Try

    End Function

    ''' <summary>
    ''' Asks the playout log for the previous item sequence from startReference, filtered by
    ''' itemType. Only startReference appears in the log text; the item type does not.
    ''' </summary>
    Public Function ReadLogPreviousItemSequenceByItemType(stationId As Integer, startReference As Integer, itemType As MyriadItemTypes) As LogItemSequenceResult Implements ILogSr.ReadLogPreviousItemSequenceByItemType
        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogPreviousItemSequenceByItemType
        DebugMethod("stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingLogPreviousSequenceFromValueText, startReference), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            Dim sequence = Me.GetPlayoutLog(stationId).ReadPreviousItemSequence(startReference, itemType)

            Return New LogItemSequenceResult(sequence)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New LogItemSequenceResult(Nothing, ex)

        Finally
            ExitMethod(debugProc)

        End Try

    End Function

    ''' <summary>
    ''' Starts from a whole LogItemSequence rather than a reference. The log text calls
    ''' startSequence.ToString, so a Nothing startSequence throws there, before the playout log is
    ''' queried, and comes back as a failed result.
    ''' </summary>
    Public Function ReadLogNextItemSequenceFromSequence(stationId As Integer, startSequence As LogItemSequence) As LogItemSequenceResult Implements ILogSr.ReadLogNextItemSequenceFromSequence
        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogNextItemSequenceFromSequence
        DebugMethod("stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim nextSequence As New LogItemSequence

            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingLogNextSequenceFromValueText, startSequence.ToString), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            nextSequence = Me.GetPlayoutLog(stationId).ReadNextItemSequence(startSequence)

            Return New LogItemSequenceResult(nextSequence)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New LogItemSequenceResult(Nothing, ex)

        Finally
            ExitMethod(debugProc)

        End Try

    End Function

    ''' <summary>
    ''' Calls the same-named playout-log method with a reference instead of a sequence. It shares
    ''' its log text with ReadLogNextItemSequenceFromSequence, and the two differ only in the value
    ''' formatted into it.
    ''' </summary>
    Public Function ReadLogNextItemSequenceFromReference(stationId As Integer, startReference As Integer) As LogItemSequenceResult Implements ILogSr.ReadLogNextItemSequenceFromReference
        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogNextItemSequenceFromReference
        DebugMethod("stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim nextSequence As New LogItemSequence

            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingLogNextSequenceFromValueText, startReference), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            nextSequence = Me.GetPlayoutLog(stationId).ReadNextItemSequence(startReference)

            Return New LogItemSequenceResult(nextSequence)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New LogItemSequenceResult(Nothing, ex)

        Finally
            ExitMethod(debugProc)

        End Try

    End Function

    ''' <summary>
    ''' Mirrors ReadLogPreviousItemSequenceByItemType but calls ReadNextItemSequence. It writes
    ''' exactly the same log text as ReadLogNextItemSequenceFromReference, so the two requests
    ''' cannot be told apart in the connection log.
    ''' </summary>
    Public Function ReadLogNextItemSequenceByItemType(stationId As Integer, startReference As Integer, itemType As MyriadItemTypes) As LogItemSequenceResult Implements ILogSr.ReadLogNextItemSequenceByItemType
        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogNextItemSequenceByItemType
        DebugMethod("stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingLogNextSequenceFromValueText, startReference), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            Dim sequence = Me.GetPlayoutLog(stationId).ReadNextItemSequence(startReference, itemType)

            Return New LogItemSequenceResult(sequence)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New LogItemSequenceResult(Nothing, ex)

        Finally
            ExitMethod(debugProc)

        End Try

    End Function

    ''' <summary>
    ''' Returns the last sequence in the station's log. Unlike the other methods here, it can fall
    ''' back to the caller's own station.
    ''' </summary>
    Public Function ReadLogLastSequence(stationId As Integer) As LogItemSequenceResult Implements ILogSr.ReadLogLastSequence

        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogLastSequence
        DebugMethod("stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim lastSequence As New LogItemSequence

            ' Only this method reads a negative station id as "use the caller's station". With
            ' stationId = -1 and a connection whose StationId is 3, the log of station 3 is read,
            ' while zero and positive ids pass through unchanged. The DebugMethod trace above
            ' still shows the original value, for example "stationId-1".
            If stationId < 0 Then stationId = connection.StationId

            connection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingLogLastSequenceText, AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            lastSequence = Me.GetPlayoutLog(stationId).ReadLastSequence()

            Return New LogItemSequenceResult(lastSequence)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New LogItemSequenceResult(Nothing, ex)

        Finally
            ExitMethod(debugProc)

        End Try

    End Function


    ''' <summary>
    ''' Passes the starting sequence and offset to ReadItemSequenceByOffset, with True as the third
    ''' argument.
    ''' </summary>
    Public Function ReadLogItemSequenceByOffsetFromOffset(stationId As Integer, sequence As LogItemSequence, offset As Integer) As LogItemSequenceResult Implements ILogSr.ReadLogItemSequenceByOffsetFromOffset
        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogItemSequenceByOffsetFromOffset
        DebugMethod("stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim itemSequence As New LogItemSequence

            ' Only the starting sequence is written to the log; the offset is not part of the
            ' message.
            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingLogItemSequenceFromSequenceText, sequence.ToString), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            itemSequence = Me.GetPlayoutLog(stationId).ReadItemSequenceByOffset(sequence, offset, True)

            Return New LogItemSequenceResult(itemSequence)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New LogItemSequenceResult(Nothing, ex)

        Finally
            ExitMethod(debugProc)

        End Try

    End Function


    ''' <summary>
    ''' Uses the same offset lookup, but the start is given as a base and index pair rather than as
    ''' a LogItemSequence object.
    ''' </summary>
    Public Function ReadLogItemSequenceByOffsetFromIndex(stationId As Integer, sequenceBase As Integer, sequenceIndex As Integer, offset As Integer) As LogItemSequenceResult Implements ILogSr.ReadLogItemSequenceByOffsetFromIndex
        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogItemSequenceByOffsetFromIndex
        DebugMethod("stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim sequence As New LogItemSequence

            ' Only sequenceBase is formatted into the log message; sequenceIndex and offset are
            ' not recorded.
            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingLogItemSequenceFromIndexValueText, sequenceBase), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            sequence = Me.GetPlayoutLog(stationId).ReadItemSequenceByOffset(sequenceBase, sequenceIndex, offset, True)

            Return New LogItemSequenceResult(sequence)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New LogItemSequenceResult(Nothing, ex)

        Finally
            ExitMethod(debugProc)

        End Try

    End Function

    ''' <summary>
    ''' Delegates to ReadFirstItemSequenceAfterTime on the station's playout log with the given
    ''' startTime.
    ''' </summary>
    Public Function ReadLogFirstItemSequenceAfterTime(stationId As Integer, startTime As Date) As LogItemSequenceResult Implements ILogSr.ReadLogFirstItemSequenceAfterTime
        Const debugProc = DebugProcs.GaldeLio_MyriadRemote6_Serverd_ConnectionSr_ReadLogFirstItemSequenceAfterTime
        DebugMethod("stationId" & stationId)

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim sequence As New LogItemSequence

            ' String.Format renders startTime with the default Date formatting of the current
            ' culture, so the logged text depends on the server's culture settings.
            connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ReadingLogItemSequenceAfterValueText, startTime), AppLogItemStruct.SourceTypeEnum.User, LoggingLevelEnum.Normal)

            sequence = Me.GetPlayoutLog(stationId).ReadFirstItemSequenceAfterTime(startTime)

            Return New LogItemSequenceResult(sequence)

        Catch ex As Exception
            ReportError(Nothing, MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' As in the other methods, a failure is reported through ReportError and yields a
            ' result holding no sequence and the exception.
            Return New LogItemSequenceResult(Nothing, ex)

        Finally
            ExitMethod(debugProc)

        End Try

    End Function


#End Region

#End Region

End Class
