Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.SecurityLogging
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.Directory6

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr

    ''' <summary>
    ''' Records a history entry for a playout log action on behalf of the calling client. The
    ''' connection is found from the hub's current connection id, the action is noted in that
    ''' connection's own log, and then it is written through the connection's database under the
    ''' playout log editor area. Any exception is returned inside the VoidResult instead of
    ''' propagating to the client.
    ''' </summary>
    Public Function LogActionToLogHistory(ByVal stationId As Integer, eventId As ScheduledLogEventIdsEnum, firstReference As String, secondReference As String, notes As String, success As DirectoryEventStatusEnum) As VoidResult Implements IConnectionSr.LogActionToLogHistory
        ___BRDebug.EnterMethod("stationId" & stationId, NameOf(LogActionToLogHistory))
        Try
            ' Each method in this class resolves its connection from Context.ConnectionId. Any
            ' exception, from this lookup or from a later step, is reported with the same
            ' couldn't-find-connection text in the catch block.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            ' The received date is refreshed before the real work runs, so it is updated even when
            ' the later call fails.
            connection.UpdateMessageReceivedDate()
            ' Only the event id and status are written to the connection log; the references and
            ' notes go only to the history record.
            connection.AddToLog(String.Format(PlayoutStringResources.LoggingActionToHistoryValueText, eventId, success))
            connection.MyriadDatabase.LogActionToHistory(AppAreaIdsEnum.PlayoutLogEditor, eventId, stationId, Nothing, firstReference, secondReference, notes, success)
            Return New VoidResult
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New VoidResult(ex)
        Finally
            ___BRDebug.ExitMethod(NameOf(LogActionToLogHistory))
        End Try
    End Function

    ''' <summary>
    ''' Starts a bulk change on the service instance owned by this connection; stationId is used
    ''' only in the debug trace. FinishBulkChange forwards to the same per-connection service
    ''' instance, so a client must begin and finish on the same connection for the two calls to pair
    ''' up.
    ''' </summary>
    Public Function BeginBulkChange(ByVal stationId As Integer) As VoidResult Implements IConnectionSr.BeginBulkChange
        ___BRDebug.EnterMethod("stationId:" & stationId, NameOf(BeginBulkChange))
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            connection.ServiceInstance.BeginBulkChange()
            Return New VoidResult
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New VoidResult(ex)
        Finally
            ___BRDebug.ExitMethod(NameOf(BeginBulkChange))
        End Try
    End Function

    ''' <summary>
    ''' Ends the bulk change opened by BeginBulkChange on this connection's service instance;
    ''' stationId again appears only in the debug trace.
    ''' </summary>
    Public Function FinishBulkChange(ByVal stationId As Integer) As VoidResult Implements IConnectionSr.FinishBulkChange
        ___BRDebug.EnterMethod("stationId:" & stationId, NameOf(FinishBulkChange))
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            connection.ServiceInstance.FinishBulkChange()
            Return New VoidResult
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New VoidResult(ex)
        Finally
            ___BRDebug.ExitMethod(NameOf(FinishBulkChange))
        End Try
    End Function

    ''' <summary>
    ''' Copies a log hour from one station's shared playout log to another's. It returns False with
    ''' a message rather than throwing when either log cannot be loaded.
    ''' </summary>
    Public Function CopyHour(sourceStationId As Integer, destStationId As Integer, params As CopyLogHourParams) As BooleanResult Implements IConnectionSr.CopyHour
        ___BRDebug.EnterMethod("Source StationId: {0}, Destination StationId: {1}, start hour: {2}".FormatString(sourceStationId, destStationId, params?.SourceStartUtc), NameOf(CopyHour))
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim sourceLog = connection.MyriadDatabase.GetSharedPlayoutLog(sourceStationId)
            ' The source is checked first, so if both logs are missing only the source message
            ' comes back.
            If sourceLog Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.CouldNotReadSourceLogText)
            End If
            Dim destinationLog = connection.MyriadDatabase.GetSharedPlayoutLog(destStationId)
            If destinationLog Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.CouldNotReadDestinationLogText)
            End If

            ' The caller's params object is filled in with this connection's directory database
            ' and user before the copy, so values sent by the client for these two are replaced.
            params.DirectoryDatabase = connection.DirectoryDatabase
            params.CurrentUser = connection.MyriadUser

            Return DbCoreShared.CopyLogHour(sourceLog, destinationLog, params)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New BooleanResult(False, ex)
        Finally
            ___BRDebug.ExitMethod(NameOf(CopyHour))
        End Try
    End Function

    ''' <summary>
    ''' Reads the items between two sequences directly from the station's playout log, not through
    ''' the service instance. Each item is then sanitised for this client before the list is
    ''' returned.
    ''' </summary>
    Public Function ReadLogItemsFromSequence(stationId As Integer, startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItemAdditionalInfoEnum, additionalWhereSql As String) As ObjectResult(Of LogItems) Implements IConnectionSr.ReadLogItemsFromSequence
        ___BRDebug.EnterMethod("stationId:" & stationId, NameOf(ReadLogItemsFromSequence))
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            connection.AddToLog(String.Format(PlayoutStringResources.ReadingLogItemsFromValueToValueText, startSequence.ToString, endSequence.ToString))

            ' Get the playout log so we can sanitise items
            Dim playoutLog = GetPlayoutLog(stationId)

            ' The additional where SQL string is passed through unchanged to the log's ReadItems.
            Dim result = playoutLog.ReadItems(startSequence, endSequence, additionalInfo, additionalWhereSql)

            ' The mode defaults to remote log editor. It switches to on-air studio remote only
            ' when the connection has a playout remote manager client that reports itself as the
            ' on-air controller.
            Dim sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.RemoteLogEditor
            If connection?.PlayoutRemoteManagerClient IsNot Nothing AndAlso connection.PlayoutRemoteManagerClient.IsOnAirController = True Then sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.OnAirStudioRemote

            ' A Nothing result skips sanitising and is returned wrapped as Nothing, which the
            ' trace records as "nothing".
            If result IsNot Nothing Then
                For Each item In result
                    ' Each item is adjusted according to whether this client supports multiple
                    ' attributes and time stretching, so two clients reading the same items can
                    ' receive different results.
                    RemoteEditEngine.SanitiseLogItem(item, playoutLog, sanitiseMode, connection.ClientSupportsMultipleAttributes(), connection.ClientSupportsTimeStretching())
                Next
            End If
            ___BRDebug.Append(String.Format(PlayoutStringResources.ResultColonValueText, If(result Is Nothing, "nothing", result.Count)))

            Return New ObjectResult(Of LogItems)(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of LogItems)(ex)
        Finally
            ___BRDebug.ExitMethod(NameOf(ReadLogItemsFromSequence))
        End Try
    End Function

    ''' <summary>
    ''' Reads up to numberItems items from startSequence through the connection's service instance;
    ''' stationId only feeds the trace. Unlike ReadLogItemsFromSequence, no sanitising is applied in
    ''' this method.
    ''' </summary>
    Public Function ReadLogItemsFromCount(stationId As Integer, startSequence As LogItemSequence, numberItems As Integer, additionalInfo As LogItemAdditionalInfoEnum, additionalWhereSql As String) As ObjectResult(Of LogItems) Implements IConnectionSr.ReadLogItemsFromCount
        ___BRDebug.EnterMethod(String.Format("stationId: {0}", stationId), NameOf(ReadLogItemsFromCount))
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim result = connection.ServiceInstance.ReadLogItemsFromCount(startSequence, numberItems, additionalInfo, additionalWhereSql)

            ' Logs the item count, or "nothing" when the service returned no list.
            ___BRDebug.Append(String.Format("Result: {0}", If(result Is Nothing, "nothing", result.Count)))

            Return New ObjectResult(Of LogItems)(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of LogItems)(ex)
        Finally
            ___BRDebug.ExitMethod(NameOf(ReadLogItemsFromCount))
        End Try
    End Function

    ''' <summary>
    ''' Fetches the hour-start item for the given sequence base from the connection's service
    ''' instance. A Nothing result is passed back wrapped and traced as "nothing".
    ''' </summary>
    Public Function ReadLogHourStartItemFromSequence(stationId As Integer, sequenceBase As Integer) As ObjectResult(Of ILog.HourStartItem) Implements IConnectionSr.ReadLogHourStartItemFromSequence
        ___BRDebug.EnterMethod("stationId:" & stationId, NameOf(ReadLogHourStartItemFromSequence))
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim result = connection.ServiceInstance.ReadLogHourStartItemFromSequence(sequenceBase)

            ___BRDebug.Append(String.Format("Result: {0}", If(result Is Nothing, "nothing", result.ToString)))

            Return New ObjectResult(Of ILog.HourStartItem)(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of ILog.HourStartItem)(ex)
        Finally
            ___BRDebug.ExitMethod(NameOf(ReadLogHourStartItemFromSequence))
        End Try
    End Function

    ''' <summary>
    ''' Reads the item just before the given reference from the station's playout log. It then
    ''' sanitises that item with the same mode and client capability rules used by
    ''' ReadLogItemsFromSequence.
    ''' </summary>
    Public Function ReadLogPreviousItem(ByVal stationId As Integer, ByVal reference As Integer, additionalInfo As LogItemAdditionalInfoEnum) As ObjectResult(Of LogItem) Implements ILogSr.ReadLogPreviousItem
        ___BRDebug.EnterMethod("stationId" & stationId, NameOf(ReadLogPreviousItem))
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim result As LogItem = Nothing
            ' The reference is logged before the read, so the connection log shows the request
            ' even if the read throws.
            connection.AddToLog(String.Format(PlayoutStringResources.ReadingLogItemPreviousToValueText, reference))

            ' Read the item
            Dim targetLog = GetPlayoutLog(stationId)
            result = targetLog.ReadPreviousItem(reference, additionalInfo)

            Dim sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.RemoteLogEditor
            ' Same mode choice as in ReadLogItemsFromSequence: on-air studio remote only when an
            ' on-air controller client is attached, otherwise remote log editor.
            If connection.PlayoutRemoteManagerClient IsNot Nothing AndAlso connection.PlayoutRemoteManagerClient.IsOnAirController = True Then sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.OnAirStudioRemote
            RemoteEditEngine.SanitiseLogItem(result, targetLog, sanitiseMode, connection.ClientSupportsMultipleAttributes(), connection.ClientSupportsTimeStretching())

            Return New ObjectResult(Of LogItem)(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of LogItem)(ex)
        Finally
            ___BRDebug.ExitMethod(NameOf(ReadLogPreviousItem))
        End Try
    End Function

    ''' <summary>
    ''' Reads a single item by reference from the station's playout log, sanitises it for this
    ''' client and returns it. Exceptions come back inside the ObjectResult.
    ''' </summary>
    Public Function ReadLogItem(ByVal stationId As Integer, ByVal reference As Integer, ByVal additionalInfo As LogItemAdditionalInfoEnum) As ObjectResult(Of LogItem) Implements ILogSr.ReadLogItem
        ___BRDebug.EnterMethod("stationId" & stationId, NameOf(ReadLogItem))
        Try
            Dim result As LogItem = Nothing
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()
            connection.AddToLog(String.Format(PlayoutStringResources.ReadingLogItemValueText, reference))

            ' Read the item
            Dim targetLog = GetPlayoutLog(stationId)
            ' additionalInfo is passed through to control which extra details the log reads for
            ' the item.
            result = targetLog.ReadItem(reference, additionalInfo)

            Dim sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.RemoteLogEditor
            ' The connection's remote manager client decides the sanitise mode, as in the
            ' neighbouring read methods.
            If connection.PlayoutRemoteManagerClient IsNot Nothing AndAlso connection.PlayoutRemoteManagerClient.IsOnAirController = True Then sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.OnAirStudioRemote
            RemoteEditEngine.SanitiseLogItem(result, targetLog, sanitiseMode, connection.ClientSupportsMultipleAttributes(), connection.ClientSupportsTimeStretching())

            Return New ObjectResult(Of LogItem)(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of LogItem)(ex)
        Finally
            ___BRDebug.ExitMethod(NameOf(ReadLogItem))
        End Try
    End Function

    ''' <summary>
    ''' Reads the item following the given reference, the counterpart of ReadLogPreviousItem. It
    ''' goes through the same logging, lookup and sanitising steps.
    ''' </summary>
    Public Function ReadLogNextItem(ByVal stationId As Integer, ByVal reference As Integer, additionalInfo As LogItemAdditionalInfoEnum) As ObjectResult(Of LogItem) Implements ILogSr.ReadLogNextItem
        ___BRDebug.EnterMethod("stationId" & stationId, NameOf(ReadLogNextItem))
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Me.Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            Dim result As LogItem = Nothing
            connection.AddToLog(String.Format(PlayoutStringResources.ReadingNextLogItemAfterValueText, reference))

            ' Read the item
            Dim targetLog = GetPlayoutLog(stationId)
            ' The next item is read from the station's playout log directly, not through the
            ' per-connection service instance used by the count-based and hour-start reads.
            result = targetLog.ReadNextItem(reference, additionalInfo)

            Dim sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.RemoteLogEditor
            If connection.PlayoutRemoteManagerClient IsNot Nothing AndAlso connection.PlayoutRemoteManagerClient.IsOnAirController = True Then sanitiseMode = RemoteEditEngine.SanitiseLogItemConnModeEnum.OnAirStudioRemote
            ' The item is sanitised with this client's capability flags before it is wrapped in
            ' the result.
            RemoteEditEngine.SanitiseLogItem(result, targetLog, sanitiseMode, connection.ClientSupportsMultipleAttributes(), connection.ClientSupportsTimeStretching())

            Return New ObjectResult(Of LogItem)(result)
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex)
            Return New ObjectResult(Of LogItem)(ex)
        Finally
            ___BRDebug.ExitMethod(NameOf(ReadLogNextItem))
        End Try
    End Function
End Class
