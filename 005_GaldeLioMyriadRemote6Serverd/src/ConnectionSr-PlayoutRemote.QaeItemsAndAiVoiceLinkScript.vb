' This code lets a remote client drive the audio engine at a playout location and generate AI
' voice link scripts through a SignalR hub. Each method first finds the caller's RemoteConnection
' from the SignalR connection id and updates its received-message date. The three Qae methods then
' check that a playout client has been opened and is connected, await the remote call, log the
' outcome and wrap the returned Boolean in a BooleanResult. Every method catches exceptions,
' reports them and returns them inside the result object instead of letting them reach the hub.
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.MediaSearch
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

Partial Public Class ConnectionSr
  Inherits Hub(Of ICallbackSr)
  Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr, GaldeLio.MyriadPlayoutCore6.ICredentialsSr, GaldeLio.MyriadRemote6.Core.IDatabaseSr, GaldeLio.MyriadRemote6.Core.IFavouritesSr, GaldeLio.MyriadRemote6.Core.News.INewsSr, GaldeLio.MyriadNewsDatabaseCore6.INewsSr6, GaldeLio.MyriadRemote6.Core.IOcpSr, GaldeLio.MyriadRemote6.Core.IPlayHistorySr, GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, GaldeLio.MyriadRemote6.Core.IReportsSr, GaldeLio.MyriadRemote6.Core.IAnalysisSr, GaldeLio.MyriadRemote6.Core.ISessionSr, GaldeLio.MyriadPlayoutCore6.IStationSr, GaldeLio.MyriadRemote6.Core.MyriadTasks.ITasksSr, GaldeLio.MyriadRemote6.Core.IConnectionSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IDirectorySr, GaldeLio.MyriadRemote6.Core.IImporterGroupsSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IMediaSr, GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr, GaldeLio.MyriadRemote6.Core.ISecuritySr

  ''' <summary>
  ''' Asks the playout location's audio engine to play the item at itemIndex for the given reason.
  ''' The result holds the engine's Boolean, or False with a message when no playout client was
  ''' opened or it is disconnected.
  ''' </summary>
  Public Async Function QaeRequestPlayItem(itemIndex As Integer, reason As QnxtAudioEngine.QaeGoReasonEnum) As Task(Of BooleanResult) Implements GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.QaeRequestPlayItem
    Dim res As BooleanResult
    Try
      ' If the lookup throws, or yields Nothing so that the next line throws, control goes to the
      ' Catch. That is why the Catch reports a missing connection.
      Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()
      If remoteConnection.PlayoutRemoteManagerClient Is Nothing Then
        res = New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
      Else
        With remoteConnection.PlayoutRemoteManagerClient
          If Not .IsConnected Then
            res = New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            ' Exit Try jumps straight to Return res. Every branch must assign res before leaving
            ' the Try.
            Exit Try
          Else
            Dim result As Boolean = Await .QaeRequestPlayItemAsync(itemIndex, reason)
            With remoteConnection
              ' This is logged whether the engine returned True or False. The format string
              ' receives the index and the outcome as its two arguments.
              .AddToLog(String.Format(My.Resources.PlayoutStringResources.RequestPlayQAEItemSuccessText, itemIndex, result), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Remote)
            End With
            res = New BooleanResult(result)
            Exit Try
          End If
        End With
      End If

    Catch ex As Exception
      ' The exception is reported here and then packed into a failed BooleanResult. The client
      ' receives an ordinary failure instead of a hub error.
      ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      res = New BooleanResult(False, ex)
    End Try
    Return res
  End Function

  ''' <summary>
  ''' Follows the same pattern as QaeRequestPlayItem, but forwards itemIndex and dumpType to the
  ''' engine's dump call and logs with the dump message.
  ''' </summary>
  Public Async Function QaeDumpItem(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) As Task(Of BooleanResult) Implements GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.QaeDumpItem
    Dim res As BooleanResult
    Try
      Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()
      If remoteConnection.PlayoutRemoteManagerClient Is Nothing Then
        res = New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
      Else
        With remoteConnection.PlayoutRemoteManagerClient
          If Not .IsConnected Then
            res = New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            Exit Try
          Else
            Dim result As Boolean = Await .QaeDumpItemAsync(itemIndex, dumpType)
            With remoteConnection
              .AddToLog(String.Format(My.Resources.PlayoutStringResources.DumpQAEItemSuccessText, itemIndex, result), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Remote)
            End With
            res = New BooleanResult(result)
            Exit Try
          End If
        End With
      End If

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      res = New BooleanResult(False, ex)
    End Try
    Return res
  End Function

  ''' <summary>
  ''' Follows the same pattern, asking the engine to toggle the chain type of the item at itemIndex.
  ''' No other parameter is sent.
  ''' </summary>
  Public Async Function QaeToggleItemChainType(itemIndex As Integer) As Task(Of BooleanResult) Implements GaldeLio.MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.QaeToggleItemChainType
    Dim res As BooleanResult
    Try
      Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()
      If remoteConnection.PlayoutRemoteManagerClient Is Nothing Then
        res = New BooleanResult(False, My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
      Else
        With remoteConnection.PlayoutRemoteManagerClient
          If Not .IsConnected Then
            res = New BooleanResult(False, My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            Exit Try
          Else
            Dim result As Boolean = Await .QaeToggleItemChainTypeAsync(itemIndex)
            With remoteConnection
              .AddToLog(String.Format(My.Resources.PlayoutStringResources.ToggleQAEItemChainTypeSuccessText, itemIndex, result), AppLogItemStruct.SourceTypeEnum.Remote, LoggingLevelEnum.Remote)
            End With
            res = New BooleanResult(result)
            Exit Try
          End If
        End With
      End If

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
      res = New BooleanResult(False, ex)
    End Try
    Return res
  End Function

  ''' <summary>
  ''' Generates the script for an AI voice link item in a station's playout log. Where the log item
  ''' has a sequence base, it supplies nearby log items as context, and it reports success or
  ''' failure in a GenerateAiVoiceLinkScriptResult.
  ''' </summary>
  Public Async Function GenerateAiVoiceLinkScript(stationId As Integer, logItem As LogItem, item As AiVoiceLinkItem, useExistingScript As Boolean, populatePlaceholders As Boolean, reason As MyriadLog.GenerateAiVoiceLinkScriptReason) As Task(Of IVoiceTracksSr.GenerateAiVoiceLinkScriptResult) Implements GaldeLio.MyriadRemote6.Core.IVoiceTracksSr.GenerateAiVoiceLinkScript
    Dim res As IVoiceTracksSr.GenerateAiVoiceLinkScriptResult
    Try
      Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()
      ' The feature check uses the connection's own StationId and runs before any substitution of
      ' the stationId parameter. A request for another station is therefore gated by the caller's
      ' station.
      If Not Await remoteConnection.MyriadDatabase.IsStationFeatureEnabledAsync(remoteConnection.StationId, Stations.EnablerCodeFeaturesFlags.AiVoiceLinks) Then
        Dim message As String = "Does not have Schedule AI Voice Link feature"
        ___BRDebug.Append(message, DebugMode.Verbose, DebugIndent.None)
        ' FailMessage is the only field set, so the client sees a plain text reason and no item.
        res = New IVoiceTracksSr.GenerateAiVoiceLinkScriptResult With {.FailMessage = "This station is not enabled for AI Voice Links"}
        Exit Try
      End If

      Dim logItems As List(Of LogItem) = Nothing
      ' A negative stationId, for example -1, means the caller's own station.
      If stationId < 0 Then
        stationId = remoteConnection.StationId
      End If
      Dim playoutLog As MyriadLog = GetPlayoutLog(stationId)
      ' Context items are read only when the log item has a positive sequence base. The window
      ' spans one hour before to one hour after its base time: an item based at 14:00 UTC reads
      ' from the 13:00 base to the 15:00 base. Otherwise logItems stays Nothing.
      If logItem.SequenceBase > 0 Then
        logItems = Await playoutLog.ReadDisplayItemsForHoursAsync(LogItemSequence.GetSequenceBaseFromUtcDateTime(logItem.SequenceBaseDateTimeUtc.AddHours(-1)), LogItemSequence.GetSequenceBaseFromUtcDateTime(logItem.SequenceBaseDateTimeUtc.AddHours(1)), False, ReadDisplayItemsInfoEnum.None, Nothing, True)
      End If

      ' The script-source flag is True only when the item does not use a manual script and does
      ' use a GPT script. And evaluates both operands.
      Dim result As BooleanResult = Await playoutLog.GenerateAiVoiceLinkScriptAsync(logItem, item, logItems, useExistingScript, populatePlaceholders, Not item.Params.UseManualScript And item.Params.UseGptScript, reason, Nothing)
      ' A Nothing result is passed through to the constructor too, so the client gets a failure in
      ' both cases.
      If result Is Nothing OrElse Not result.Result Then
        res = New IVoiceTracksSr.GenerateAiVoiceLinkScriptResult(result)
      Else
        ' On success the caller gets back the same item and logItem objects that were passed in,
        ' as they stand after the generation call.
        res = New IVoiceTracksSr.GenerateAiVoiceLinkScriptResult With {.AiVoiceLinkItem = item, .LogItem = logItem}
      End If

    Catch ex As Exception
      ' Any exception, including one from the feature check or the log read, is reported and
      ' returned inside the result.
      ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      res = New IVoiceTracksSr.GenerateAiVoiceLinkScriptResult(ex)
    End Try
    Return res
  End Function

End Class
