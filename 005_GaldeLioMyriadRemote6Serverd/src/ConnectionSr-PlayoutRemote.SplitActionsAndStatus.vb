' Relays split requests from a remote client on this SignalR hub to the playout location that
' client has opened. Every method follows one path. It finds the caller's RemoteConnection from
' the hub connection id and refreshes that connection's last-message time. It then checks that a
' PlayoutManagerClient exists and is connected, and awaits the same-named method on that client's
' hub proxy. A missing or disconnected playout client gives a failure result with a localized
' message instead of a call. Any exception is reported and becomes a failure result, so callers
' get a result rather than a thrown error.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR.Models
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)
  Implements IConnectionSr
  Implements ISessionSr
#Region "Splits"
  ''' <summary>
  ''' The arguments pass through unchanged. The string given to Invoke must match the method name on
  ''' the playout side. If either end is renamed, the call fails at run time and comes back as a
  ''' failure result from the Catch block.
  ''' </summary>
  Public Async Function SplitsPerformSplitGroupAction(e As SplitGroupActionEventArgs) As Task(Of BooleanResult) Implements IConnectionSr.SplitsPerformSplitGroupAction
    Try
      Dim con As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ' The received date is refreshed before the checks, so even a rejected request counts as
      ' activity on this connection.
      con.UpdateMessageReceivedDate()
      ' This check comes before IsConnected is read, because the client is Nothing when no playout
      ' location has been opened.
      If con.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
      Dim m As PlayoutManagerClient = con.PlayoutRemoteManagerClient
      If m.IsConnected = False Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
      Return Await m.HubProxy.Invoke(Of BooleanResult)("SplitsPerformSplitGroupAction", e)
    Catch exy As Exception
      ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, exy, True)
      ' The failure result is built from the exception itself, unlike the two message-only results
      ' above.
      Return New BooleanResult(False, exy)
    End Try
  End Function
  ''' <summary>
  ''' Same relay as the group action, with break action arguments sent under the break method name.
  ''' </summary>
  Public Async Function SplitsPerformSplitBreakAction(e As SplitBreakActionEventArgs) As Task(Of BooleanResult) Implements IConnectionSr.SplitsPerformSplitBreakAction
    Try
      Dim con As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      con.UpdateMessageReceivedDate()
      If con.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
      Dim m As PlayoutManagerClient = con.PlayoutRemoteManagerClient
      If m.IsConnected = False Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
      Return Await m.HubProxy.Invoke(Of BooleanResult)("SplitsPerformSplitBreakAction", e)
    Catch exy As Exception
      ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, exy, True)
      Return New BooleanResult(False, exy)
    End Try
  End Function
  ''' <summary>
  ''' Same relay pattern, forwarding a SplitStatus value under the SplitsSetSplitStatus name.
  ''' </summary>
  Public Async Function SplitsSetSplitStatus(e As SplitStatus) As Task(Of BooleanResult) Implements IConnectionSr.SplitsSetSplitStatus
    Try
      Dim con As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      con.UpdateMessageReceivedDate()
      If con.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
      Dim m As PlayoutManagerClient = con.PlayoutRemoteManagerClient
      If m.IsConnected = False Then Return New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
      Return Await m.HubProxy.Invoke(Of BooleanResult)("SplitsSetSplitStatus", e)
    Catch exy As Exception
      ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, exy, True)
      Return New BooleanResult(False, exy)
    End Try
  End Function
  ''' <summary>
  ''' Takes no arguments and returns a ReadSplitGroupInformationResult. The two not-ready cases use
  ''' its message-only constructor instead of a BooleanResult.
  ''' </summary>
  Public Async Function ReadSplitGroupInformation() As Task(Of GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.ReadSplitGroupInformationResult) Implements IConnectionSr.ReadSplitGroupInformation
    Try
      Dim con As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      con.UpdateMessageReceivedDate()
      If con.PlayoutRemoteManagerClient Is Nothing Then Return New IPlayoutManager.ReadSplitGroupInformationResult(My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
      Dim m As PlayoutManagerClient = con.PlayoutRemoteManagerClient
      If m.IsConnected = False Then Return New IPlayoutManager.ReadSplitGroupInformationResult(My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
      Return Await m.HubProxy.Invoke(Of GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.ReadSplitGroupInformationResult)("ReadSplitGroupInformation")
    Catch exy As Exception
      ' The text returned by ReportError is kept here and set as FailMessage, so the client
      ' receives the same message that was reported.
      Dim msg As String = ReportError(My.Resources.RESStringResources.CouldntFindConnectionErrorText, exy, True)
      Return New IPlayoutManager.ReadSplitGroupInformationResult(exy) With {.FailMessage = msg}
    End Try
  End Function
#End Region

End Class
