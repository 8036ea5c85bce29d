' These SignalR hub methods let a remote client read and drive the Qae state of the playout
' location linked to its session. Each method looks up the caller's RemoteConnection by the
' SignalR connection id and records that a message arrived. It then checks two preconditions in
' order: a playout manager client must have been opened for the connection, and that client must
' report itself connected. Only when both hold is the request passed to the PlayoutManagerClient.
' Otherwise a failed result carrying a localized reason string is returned. Any exception raised
' in the Try block is reported through BRDebug and returned inside the result object instead of
' propagating to the hub caller.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.CommonExtensions
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadRemote6.Core.RemoteConnectionManagement
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources.PlayoutStringResources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports Microsoft.AspNet.SignalR
Imports System.Web.Http
Imports System.Net.Http

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)

#Region "Methods - Public"

#Region "Methods - Public - Qae - Remote Controls"

    ''' <summary>
    ''' Returns the QaeState value already held by the client object, without asking the playout
    ''' location. The caller gets the client's latest known snapshot.
    ''' </summary>
    Public Async Function QaeGetState() As Task(Of ObjectResult(Of QaeState))
        BRDebug.EnterMethod()
        Try
            ' Context.ConnectionId identifies this SignalR connection and serves as the session
            ' key. Every method here resolves the connection the same way before anything else.
            Dim lConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' Runs before the precondition checks, so the session's received date is updated even
            ' when the call ends in a failure result.
            lConnection.UpdateMessageReceivedDate()

            ' A missing client means no playout connection was ever opened for this session. This
            ' differs from the next check, where a client exists but is currently disconnected.
            If lConnection.PlayoutRemoteManagerClient Is Nothing Then
                ' Awaiting an already-completed task continues synchronously, so this branch
                ' returns straight away like the others.
                Await Task.CompletedTask
                Return New ObjectResult(Of QaeState)(Nothing, ConnectionToPlayoutLocationHasNotBeenOpenedText)
            Else
                Dim lClient As PlayoutManagerClient = lConnection.PlayoutRemoteManagerClient

                If lClient.IsConnected = False Then
                    Return New ObjectResult(Of QaeState)(Nothing, NotCurrentlyConnectedToThePlayoutLocationText)
                Else
                    Return New ObjectResult(Of QaeState)(lClient.QaeState)
                End If
            End If
        Catch lEx As Exception
            ' The same description text is used whatever step threw, including failures inside the
            ' client call.
            BRDebug.ReportError(ex:=lEx,
                                        description:=RESStringResources.CouldntFindConnectionErrorText,
                                        manuallyReported:=True)
            ' The ObjectResult is built from the exception alone, so the result holds no QaeState
            ' value.
            Return New ObjectResult(Of QaeState)(lEx)
        Finally
            BRDebug.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Forwards a GO command and passes the playout side's Boolean reply straight back to the
    ''' caller.
    ''' </summary>
    Public Async Function QaeGo() As Task(Of BooleanResult)
        BRDebug.EnterMethod()
        Try
            Dim lConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            lConnection.UpdateMessageReceivedDate()

            If lConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, ConnectionToPlayoutLocationHasNotBeenOpenedText)
            Else
                Dim lClient As PlayoutManagerClient = lConnection.PlayoutRemoteManagerClient

                If lClient.IsConnected = False Then
                    Return New BooleanResult(False, NotCurrentlyConnectedToThePlayoutLocationText)
                Else
                    Dim lVal As Boolean = Await lClient.QaeGoAsync
                    ' The log entry records the returned Boolean, so a GO that the playout side
                    ' rejects is logged too, not only one that succeeds.
                    lConnection.AddToLog(String.Format(LogGOSuccessValueText, lVal))
                    BRDebug.Append("Result:" & lVal.ToString)
                    ' A False reply from the client becomes a failed BooleanResult with no
                    ' message, unlike the precondition failures above.
                    Return New BooleanResult(lVal)
                End If
            End If
        Catch lEx As Exception
            BRDebug.ReportError(ex:=lEx,
                                        description:=RESStringResources.CouldntFindConnectionErrorText,
                                        manuallyReported:=True)
            Return New BooleanResult(False, lEx)
        Finally
            BRDebug.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Takes a single mode value; the QaeChangeModeParams method below sends a parameter object to
    ''' the same client method instead.
    ''' </summary>
    Public Async Function QaeChangeMode(mode As DbCoreShared.QaeModeEnum) As Task(Of BooleanResult)
        BRDebug.EnterMethod()
        Try
            Dim lConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            lConnection.UpdateMessageReceivedDate()

            If lConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, ConnectionToPlayoutLocationHasNotBeenOpenedText)
            Else
                Dim lClient As PlayoutManagerClient = lConnection.PlayoutRemoteManagerClient

                If lClient.IsConnected = False Then
                    Return New BooleanResult(False, NotCurrentlyConnectedToThePlayoutLocationText)
                Else
                    Dim lVal As Boolean = Await lClient.ChangeQaeModeAsync(mode)
                    ' The log entry includes both the requested mode and the result, e.g. the mode
                    ' value together with False when the change is refused.
                    lConnection.AddToLog(String.Format(ChangeQAEModeToSuccessText, mode, lVal))
                    Return New BooleanResult(lVal)
                End If
            End If
        Catch lEx As Exception
            BRDebug.ReportError(ex:=lEx,
                                        description:=RESStringResources.CouldntFindConnectionErrorText,
                                        manuallyReported:=True)
            Return New BooleanResult(False, lEx)
        Finally
            BRDebug.ExitMethod()
        End Try
    End Function

    Public Async Function QaeChangeModeParams(params As IQae.ChangeModeParams) As Task(Of BooleanResult)
        BRDebug.EnterMethod()
        Try
            Dim lConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            lConnection.UpdateMessageReceivedDate()

            If lConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, ConnectionToPlayoutLocationHasNotBeenOpenedText)
            Else
                Dim lClient As PlayoutManagerClient = lConnection.PlayoutRemoteManagerClient

                If lClient.IsConnected = False Then
                    Return New BooleanResult(False, NotCurrentlyConnectedToThePlayoutLocationText)
                Else
                    ' This call differs from QaeChangeMode only in the argument passed, and its
                    ' log entry below records just the Boolean result.
                    Dim lVal As Boolean = Await lClient.ChangeQaeModeAsync(params)
                    lConnection.AddToLog(String.Format(ChangeQAEModeSuccessValueText, lVal))
                    Return New BooleanResult(lVal)
                End If
            End If
        Catch lEx As Exception
            BRDebug.ReportError(ex:=lEx,
                                        description:=RESStringResources.CouldntFindConnectionErrorText,
                                        manuallyReported:=True)
            Return New BooleanResult(False, lEx)
        Finally
            BRDebug.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' itemIndex is forwarded unchanged; this method does no range check, so any bounds handling
    ''' happens in the client or the playout side.
    ''' </summary>
    Public Async Function QaeRequestCueItem(itemIndex As Integer) As Task(Of BooleanResult)
        BRDebug.EnterMethod()
        Try
            Dim lConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            lConnection.UpdateMessageReceivedDate()

            If lConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, ConnectionToPlayoutLocationHasNotBeenOpenedText)
            Else
                Dim lClient As PlayoutManagerClient = lConnection.PlayoutRemoteManagerClient

                If lClient.IsConnected = False Then
                    Return New BooleanResult(False, NotCurrentlyConnectedToThePlayoutLocationText)
                Else
                    ' Unlike GO and mode changes, a cue request writes no entry to the connection
                    ' log.
                    Return New BooleanResult(Await lClient.QaeRequestCueItemAsync(itemIndex))
                End If
            End If
        Catch lEx As Exception
            BRDebug.ReportError(ex:=lEx,
                                        description:=RESStringResources.CouldntFindConnectionErrorText,
                                        manuallyReported:=True)
            Return New BooleanResult(False, lEx)
        Finally
            BRDebug.ExitMethod()
        End Try
    End Function

#End Region

#End Region

End Class
