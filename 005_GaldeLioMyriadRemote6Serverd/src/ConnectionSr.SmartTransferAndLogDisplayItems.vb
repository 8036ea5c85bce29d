' Forwards smart-transfer controls (start, complete, cancel) from a remote SignalR client to its
' connected playout location, and serves display items from that client's open station log. Every
' method first finds the caller's remote connection by the SignalR connection id and refreshes its
' last-message date, then checks that the needed target exists before using it. The smart-transfer
' methods invoke the hub method of the same name on the playout client and hand its result back
' unchanged. Failures come back as a failed result object rather than as a thrown exception.
Imports System.Threading.Tasks
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IPlayoutManager
    Implements IVoiceTracksSr
    Implements IStationSr
    Implements ILogSr
    Implements IScheduleSr
    Implements IMediaSr
    Implements IDirectorySr
#Region "Play History"
#Region "Player Controls (QAE)"


    ''' <summary>
    ''' The destination location id is passed through unchecked, so any validation happens on the
    ''' playout side.
    ''' </summary>
    Public Async Function QaeStartSmartTransfer(destinationLocationId As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.QaeStartSmartTransfer
        Try
            ' If the lookup yields Nothing, the call on the next line throws, and the outer Catch
            ' turns that into a failed result.
            Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()

            ' This null check must come before the With block, which dereferences the client to
            ' read IsConnected.
            If rc.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            With rc.PlayoutRemoteManagerClient
                ' A client that exists but is disconnected gets a distinct message, so callers can
                ' tell "never opened" apart from "dropped".
                If Not .IsConnected Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

                'Send the message
                Return Await .HubProxy.Invoke(Of BooleanResult)("QaeStartSmartTransfer", destinationLocationId)
            End With
        Catch ex As Exception
            ' Any exception, including one from the awaited Invoke, is reported here and returned
            ' inside a BooleanResult.
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function
    ''' <summary>
    ''' Takes no arguments, because the transfer being completed is the one the playout location
    ''' already holds.
    ''' </summary>
    Public Async Function QaeCompleteSmartTransfer() As Task(Of BooleanResult) Implements IPlayoutManager.QaeCompleteSmartTransfer
        Try
            Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()

            If rc.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            With rc.PlayoutRemoteManagerClient
                If Not .IsConnected Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

                'Send the message
                Return Await .HubProxy.Invoke(Of BooleanResult)("QaeCompleteSmartTransfer")
            End With
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same checks as the start method; only the invoked hub method name differs.
    ''' </summary>
    Public Async Function QaeCancelSmartTransfer() As Task(Of BooleanResult) Implements IPlayoutManager.QaeCancelSmartTransfer
        Try
            Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()

            If rc.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)

            With rc.PlayoutRemoteManagerClient
                If Not .IsConnected Then Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

                'Send the message
                Return Await .HubProxy.Invoke(Of BooleanResult)("QaeCancelSmartTransfer")
            End With
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New BooleanResult(False, ex)
        End Try
    End Function
#End Region
#End Region
#Region "Station Log"


#Region "Playlist / Rundown"


    ''' <summary>
    ''' Reads the log items between the two sequences from this connection's open log.
    ''' </summary>
    Public Async Function LogReadDisplayItems(startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ObjectResult(Of ILog.ReadDisplayItemsResult)) Implements ILogSr.LogReadDisplayItems
        Try
            Dim rc = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            rc.UpdateMessageReceivedDate()
            ' A missing log is reported as a result carrying a message, not as an exception.
            If rc.Log Is Nothing Then
                Return New ObjectResult(Of ILog.ReadDisplayItemsResult)(Nothing, PlayoutStringResources.ThereIsNoOpenStationLogText)
            End If

            With rc.Log
                ' The inner Try returns log-read failures without calling ReportError. Only
                ' failures outside it, such as the connection lookup, are reported by the outer
                ' handler.
                Try
                    Return New ObjectResult(Of ILog.ReadDisplayItemsResult)(Await .ReadDisplayItemsAsync(startSequence, endSequence, Nothing, True))
                Catch ex As Exception
                    Return New ObjectResult(Of ILog.ReadDisplayItemsResult)(ex)
                End Try
            End With
        Catch ex As Exception
            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of ILog.ReadDisplayItemsResult)(ex)
        End Try
    End Function
#End Region
#Region "Bug report"


#End Region
#End Region
End Class
