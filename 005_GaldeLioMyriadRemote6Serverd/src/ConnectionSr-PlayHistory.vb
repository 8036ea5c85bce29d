Imports GaldeLio.Common6
Imports GaldeLio.IlmClient
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Algorithms
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.PlayHistory
Imports GaldeLio.MyriadDatabaseCore6.PlayLog
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPublicData.Core
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks.TaskListViewModels
Imports GaldeLio.MyriadRemote6.Core.News
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging
Imports GaldeLio.SmoothStream6.MediaInfo
Imports Microsoft.Win32
Imports Myriad.ClientLibrary.Messages
Imports System.Reflection.MethodBase

Partial Public Class ConnectionSr
  Public Async Function ReadCopyrightReportWithParams(ByVal params As IPlayHistorySr.ReadCopyrightReportParams) As Task(Of ObjectResult(Of List(Of CopyrightReportResultItem))) Implements IPlayHistorySr.ReadCopyrightReportWithParams
#If DEBUG Then
    Debug.EnterMethod(DebugMode.All)
#End If
    ' This check sits outside the Try/Finally, so it writes the debug exit trace itself; the
    ' Finally block below only covers returns made inside the Try.
    If params Is Nothing OrElse params.PlayLogParams Is Nothing Then
#If DEBUG Then
      Debug.ExitMethod(DebugMode.All, "No params")
#End If
      Return New ObjectResult(Of List(Of CopyrightReportResultItem)) With {.FailMessage = My.Resources.DatabaseResources.NoParamsSuppliedText}
    End If
    Try
      Try
        ' The SignalR connection id is the session key, and any exception from the lookup or from
        ' the work below falls to the Catch and comes back as a failed result.
        Dim myriadConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
        With myriadConnection
          .UpdateMessageReceivedDate()
          ' Reports are refused unless the station allows remote media editing, and each refusal
          ' is also written to the connection's log.
          If .CanRemoteEditMedia = False Then
            .AddToLog(PlayoutStringResources.RejectedReadPlayLogItemsRequestMediaEditingNotEnabledForStationText)
            Return New ObjectResult(Of List(Of CopyrightReportResultItem)) With {.FailMessage = My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText}
          End If

          .AddToLog(String.Format(PlayoutStringResources.ReadingCopyrightReportForValueToValueText, params.PlayLogParams.StartDateTimeUtc.ToLocalTime.ToLongDateString, params.PlayLogParams.EndDateTimeUtc.ToLocalTime.ToLongDateString))
          Dim playLogs = Await .MyriadDatabase.PlayLog.ReadDisplayItemsAsync(params.PlayLogParams)
          If playLogs Is Nothing Then Return New ObjectResult(Of List(Of CopyrightReportResultItem)) With {.FailMessage = PlayoutStringResources.NoPlayLogsCouldBeReadFromThePlayHistoryText}

          ' StationId is clamped with Max against 0, so a negative id such as -1 is sent as 0
          ' while 5 stays 5.
          Dim reportResult = Await PlayHistory.PlayHistoryShared.RunCopyrightReportAsync(New PlayHistoryShared.RunCopyrightParams With {.MyriadDatabase = myriadConnection.MyriadDatabase,
                                                                                                                                       .StationId = Max(params.PlayLogParams.StationId, 0),
                                                                                                                                       .Format = params.ReportFormat,
                                                                                                                                       .PlayLogs = playLogs})
          If reportResult Is Nothing Then Return New ObjectResult(Of List(Of CopyrightReportResultItem)) With {.FailMessage = PlayoutStringResources.FailedToCreateCopyrightReportFromPlayLogsText}

          ' When the client did not ask for play log items, each report item's PlayLog reference
          ' is cleared so those play logs are not sent back with the report; an empty or missing
          ' result list is left as it is.
          If HasItems(reportResult.Result) AndAlso params.ReturnPlayLogItems = False Then
            For Each reportItem In reportResult.Result
              reportItem.PlayLog = Nothing
            Next
          End If

          Return reportResult
        End With
      Catch ex As Exception
        Report(My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
        Return New ObjectResult(Of List(Of CopyrightReportResultItem))(ex)
      End Try
    Finally
#If DEBUG Then
      Debug.ExitMethod(DebugMode.All)
#End If
    End Try
  End Function

End Class
