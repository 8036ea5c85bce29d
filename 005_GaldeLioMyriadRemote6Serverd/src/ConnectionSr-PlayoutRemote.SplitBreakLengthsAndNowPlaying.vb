' Relays playout commands from a connected SignalR client on to the playout location that the
' client's session has opened, and hands the playout side's answer back. Each method follows the
' same path: find the session's remote connection by the SignalR connection id, mark that a
' message has arrived, check that a playout client exists and is connected, then invoke the method
' of the same name on that client's hub proxy and await its typed result. Failures never escape as
' exceptions. Missing or disconnected playout clients yield a failed result carrying a localized
' message, and any thrown exception is reported and wrapped in a failed result.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports Newtonsoft.Json
Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements News.INewsSr
    Implements MyriadNewsDatabaseCore6.INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements IPlayoutManager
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
#Region "IPlayoutManager"
    ''' <summary>
    ''' Forwards the list of break dates unchanged; the playout location computes the split break
    ''' lengths and this method only relays its result.
    ''' </summary>
    Async Function ReadSplitBreakLengths(ByVal breakDates As List(Of Date)) As System.Threading.Tasks.Task(Of IPlayoutManager.ReadSplitBreakLengthsResult) Implements IPlayoutManager.ReadSplitBreakLengths
        ' The Finally block writes the matching exit trace, so entry and exit are paired on every
        ' return path, including the early failure returns and the Catch.
        ___BRDebug.EnterMethod2(DebugMode.Trace, "", "ReadSplitBreakLengths", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4157)
        Try
            ' If no remote connection matches this connection id, the next line's member call
            ' throws, and the Catch turns that into a failed result using the
            ' could-not-find-connection text.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' Refreshed before any check, so even a request that fails because playout is
            ' unavailable still counts as activity on the session.
            remoteConnection.UpdateMessageReceivedDate()
            If (remoteConnection.PlayoutRemoteManagerClient Is Nothing) Then
                ' This result type takes the failure text directly through its constructor, unlike
                ' the BooleanResult methods below, which set FailMessage on a False result.
                Return New IPlayoutManager.ReadSplitBreakLengthsResult(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If
            With remoteConnection.PlayoutRemoteManagerClient
                ' A client can exist but have dropped its link. Checking here gives a clear
                ' message instead of letting Invoke fail with a less specific exception.
                If (Not .IsConnected) Then
                    Return New IPlayoutManager.ReadSplitBreakLengthsResult(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                End If
                ' The string must match the hub method name on the playout side, and the arguments
                ' are sent in this order. Invoke(Of T) deserializes the reply into the result
                ' type, and Await keeps the hub call from blocking while playout answers.
                Return Await .HubProxy.Invoke(Of IPlayoutManager.ReadSplitBreakLengthsResult)("ReadSplitBreakLengths", breakDates)
            End With
        Catch ex As Exception
            ' ReportError logs the exception and returns the text that becomes the result's
            ' failure message.
            Dim reportText = ___BRDebug.ReportError(MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            ' The result is built from the exception, and FailMessage is then replaced with the
            ' reported text so the caller sees a readable message.
            Return New IPlayoutManager.ReadSplitBreakLengthsResult(ex) With {.FailMessage = reportText}
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Trace, "", "ReadSplitBreakLengths", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4183)
        End Try
    End Function
    ''' <summary>
    ''' Sends the supplied log items to playout as the current and next items; awaitCompletion is
    ''' passed through untouched, so any waiting it implies happens on the playout side.
    ''' </summary>
    Async Function SetCurrentAndNextLogItems(ByVal currentItems As List(Of LogItem), ByVal awaitCompletion As Boolean) As System.Threading.Tasks.Task(Of BooleanResult) Implements IPlayoutManager.SetCurrentAndNextLogItems
        ___BRDebug.EnterMethod2(DebugMode.Trace, "", "SetCurrentAndNextLogItems", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4188)
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            If (remoteConnection.PlayoutRemoteManagerClient Is Nothing) Then
                Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText}
            End If
            With remoteConnection.PlayoutRemoteManagerClient
                If (Not .IsConnected) Then
                    Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText}
                End If
                ' Argument order matters here: the items first, then the flag, matching the remote
                ' method's signature.
                Return Await .HubProxy.Invoke(Of BooleanResult)("SetCurrentAndNextLogItems", currentItems, awaitCompletion)
            End With
        Catch ex As Exception
            Dim reportText = ___BRDebug.ReportError(MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(ex) With {.FailMessage = reportText}
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Trace, "", "SetCurrentAndNextLogItems", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4214)
        End Try
    End Function
    ''' <summary>
    ''' Pushes show details to playout for now-playing use, with the same lookup, availability
    ''' checks and error wrapping as the other relays.
    ''' </summary>
    Async Function SetCurrentShowInformation(ByVal info As NowPlaying.ShowInformation) As Threading.Tasks.Task(Of BooleanResult) Implements IPlayoutManager.SetCurrentShowInformation
        ___BRDebug.EnterMethod2(DebugMode.Trace, "", "SetCurrentShowInformation", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4219)
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            If (remoteConnection.PlayoutRemoteManagerClient Is Nothing) Then
                Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText}
            End If
            With remoteConnection.PlayoutRemoteManagerClient
                If (Not .IsConnected) Then
                    Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText}
                End If
                ' The ShowInformation object is serialized as the single argument, so its shape
                ' must be one the playout side can deserialize.
                Return Await .HubProxy.Invoke(Of BooleanResult)("SetCurrentShowInformation", info)
            End With
        Catch ex As Exception
            Dim reportText = ___BRDebug.ReportError(MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(ex) With {.FailMessage = reportText}
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Trace, "", "SetCurrentShowInformation", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4245)
        End Try
    End Function
    ''' <summary>
    ''' Relays a social message with its reference and source enum to playout; no validation of the
    ''' strings happens here, so empty or Nothing values reach the remote call as they are.
    ''' </summary>
    Async Function SendSocialMessage(ByVal reference As String, ByVal message As String, ByVal source As SendSocialMessageSourceEnum) As System.Threading.Tasks.Task(Of BooleanResult) Implements IPlayoutManager.SendSocialMessage
        ___BRDebug.EnterMethod2(DebugMode.Trace, "", "SendSocialMessage", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4250)
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()
            If (remoteConnection.PlayoutRemoteManagerClient Is Nothing) Then
                Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText}
            End If
            With remoteConnection.PlayoutRemoteManagerClient
                If (Not .IsConnected) Then
                    Return New BooleanResult(False) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText}
                End If
                ' The enum value is serialized along with the two strings, so both sides must
                ' agree on its members for the source to arrive intact.
                Return Await .HubProxy.Invoke(Of BooleanResult)("SendSocialMessage", reference, message, source)
            End With
        Catch ex As Exception
            Dim reportText = ___BRDebug.ReportError(MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True)
            Return New BooleanResult(ex) With {.FailMessage = reportText}
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Trace, "", "SendSocialMessage", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRESShared6\SignalR\ConnectionSr-PlayoutRemote.vb", 4276)
        End Try
    End Function
#End Region
End Class
