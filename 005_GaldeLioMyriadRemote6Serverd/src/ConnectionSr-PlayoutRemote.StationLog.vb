Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Station Log"

    ''' <summary>
    ''' Read the Log items for the duration of the station between the 2 base hours
    ''' </summary>
    ''' <param name="startSequenceBase">For an on air log, this is the hour to start at on the current broadcast start day. For later logs, the start day's zero hour</param>
    ''' <param name="endSequenceBase">For an on air log, this is the hour to end at on the broadcast start day + 1. For later logs, the end day's zero hour</param>
    ''' <returns></returns>
    Public Async Function LogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As Task(Of ObjectResult(Of LogItems)) Implements IConnectionSr.LogReadDisplayItemsForHours
        ' Two levels of Try. Failures while finding the connection or its log are reported through
        ' the debug log. Failures in the log operation itself only go back to the caller. Every
        ' path returns a result, so nothing is thrown to the SignalR client.
        Try

            Dim c = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' This runs before the open-log check, so a call made with no station log open still
            ' counts as activity on the connection.
            c.UpdateMessageReceivedDate()
            If c.Log Is Nothing Then
                ' With no open log the value is Nothing and the failure text says why. The caller
                ' gets no exception.
                Return New ObjectResult(Of LogItems)(Nothing, PlayoutStringResources.ThereIsNoOpenStationLogText)
            End If
            ' The call below goes through this local rather than reading c.Log again.
            Dim log = c.Log

            ' Exceptions caught here become a failed result but are not passed to ReportError.
            Try
                ' CancellationToken.None means nothing can cancel this read once it starts, even
                ' if the client disconnects.
                Dim items = Await log.ReadDisplayItemsForHoursAsync(startSequenceBase, endSequenceBase, populateMissingSequences, ReadDisplayItemsInfoEnum.None, CancellationToken.None, True)
                Return New ObjectResult(Of LogItems)(New LogItems(items))
            Catch ex As Exception
                Return New ObjectResult(Of LogItems)(ex)
            End Try
        Catch ex As Exception
            ' This catch uses the connection-lookup error text, so it should only wrap code that
            ' runs before the log operation.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of LogItems)(ex)
        End Try
    End Function

    ''' <summary>
    ''' If the item in this <see cref="LogItemSequence"/>'s section in not a <see cref="MediaItems.Durations.DurationArray"/> or <see cref="MediaItems.VoiceITem"/>,
    ''' set the chain type. If the chain type is <see cref="LogItemChainTypeEnum.Add"/> and the first item in the section is a <see cref="BreakItem"/>,
    ''' set it to <see cref="LogItemChainTypeEnum.Break"/> and open a further sequence after the break, if necessary.
    ''' This method may change the addition to a break or remove an existing break. See also <see cref="ISetItemChainType.SetItemChainTypeAsync(LogItemSequence, LogItemChainTypeEnum)"/> for veersion of this method with a return value
    ''' </summary>
    ''' <param name="itemSequence"></param>
    ''' <param name="newChainType"></param>
    ''' <returns></returns>
    Public Async Function LogSetItemChainType(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult) Implements IConnectionSr.LogSetItemChainType
        ' This follows the same pattern as LogReadDisplayItemsForHours: connection-level failures
        ' are reported, and failures from the log are only returned.
        Try
            Dim c = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            c.UpdateMessageReceivedDate()
            If c.Log Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.ThereIsNoOpenStationLogText)
            End If
            Dim log = c.Log

            Try
                ' The result of SetItemChainTypeAsync is passed back to the caller unchanged.
                Dim _result = Await log.SetItemChainTypeAsync(itemSequence, newChainType, True)
                Return New BooleanResult(_result)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function

    ''' <summary>
    ''' Delete the item with the <see cref="LogItem.Reference"/>. Optionally delete any linked voice item, if this is a <see cref="MyriadDurationsAndChoices2"/>
    ''' and also delete any <see cref="QueueItem"/>. Also recalculate times if necessary and send updates to clients
    ''' </summary>
    ''' <param name="reference"></param>
    ''' <param name="softDelete">True for a soft delete, false for a hard one</param>
    ''' <param name="deleteVoiceLink">If true, and the Log is a <see cref="MyriadDurationsAndChoices2"/> and there is a linked voice item, delete the linked media item too</param>
    ''' <returns></returns>
    Public Async Function LogDeleteLogItem(reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of BooleanResult) Implements IConnectionSr.LogDeleteLogItem
        ' This follows the same pattern as LogReadDisplayItemsForHours: connection-level failures
        ' are reported, and failures from the log are only returned.
        Try

            Dim c = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            c.UpdateMessageReceivedDate()
            If c.Log Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.ThereIsNoOpenStationLogText)
            End If
            Dim log = c.Log

            Try
                ' DeleteVoiceLinkMediaItem is set after construction, because the constructor only
                ' takes the reference and the soft-delete flag.
                Dim params As DeleteLogItemParams = New DeleteLogItemParams(reference, softDelete) With {.DeleteVoiceLinkMediaItem = deleteVoiceLink}
                Dim _result = Await log.DeleteItemAsync(params, True)
                Return New BooleanResult(_result)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function
    ''' <summary>
    ''' Retore an item to the log. If the reference is already in the log or the field cleared, this does nothing. Also recalculate times if necessary and send updates to clients
    ''' </summary>
    ''' <param name="reference"></param>
    ''' <returns></returns>
    Public Async Function LogRestoreLogItem(reference As Integer) As Task(Of BooleanResult) Implements IConnectionSr.LogRestoreLogItem
        ' This follows the same pattern as LogReadDisplayItemsForHours: connection-level failures
        ' are reported, and failures from the log are only returned.
        Try

            Dim c = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            c.UpdateMessageReceivedDate()
            If c.Log Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.ThereIsNoOpenStationLogText)
            End If
            Dim log = c.Log

            Try
                Dim _result = Await log.RestoreItemAsync(reference, True)
                Return New BooleanResult(_result)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function

#End Region
End Class
