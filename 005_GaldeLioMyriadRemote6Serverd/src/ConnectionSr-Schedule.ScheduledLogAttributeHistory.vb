' Two async service calls read a station's scheduled log attribute history between two UTC dates
' and return it wrapped in an ObjectResult. Each call looks up the caller's remote connection by
' session id and updates its message-received date. It then runs the read through a fresh
' MediaItemInfoViewModel against that connection's database, and copies the view model's rule
' results and history into a ScheduledLogHistoryResult. The first call takes loose arguments and
' always passes True for the final status flag, while the second reads every filter from a
' parameter object. Any exception is reported and returned as a failed result instead of being
' thrown.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.XPlatform
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES

Partial Public Class ConnectionSr

#Region "IScheduleSr"

#Region "Schedule Log Attribute History"

  Public Async Function ReadScheduledLogAttributeHistory(stationId As Integer, startDateUtc As DateTime, endDateUtc As DateTime,
                itemType As MyriadCore6.MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) _
    As Task(Of ObjectResult(Of ScheduledLogHistoryResult)) Implements IScheduleSr.ReadScheduledLogAttributeHistory
    ___BRDebug.EnterMethod2(DebugMode.MethodTrace, $"stationId:{stationId}, startDateUtc:{startDateUtc}, endDateUtc{endDateUtc}")
    Try
      ' Exceptions from here on, including from this lookup, reach the Catch block and come back
      ' as a failed ObjectResult.
      Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()

      Dim mediaItemViewModel = New MediaItemViewModel(Nothing, False)
      ' The read fills RulesResults and ScheduledLogHistory on this instance, so the outputs below
      ' must be taken from the same object after the await.
      Dim mediaItemInfoViewModel As New MediaItemInfoViewModel(mediaItemViewModel, 0)
      ' The UTC bounds are converted to server-local time before the query. The literal True sits
      ' where the parameter version passes OnlyGoodStatusItems.
      Dim result = Await mediaItemInfoViewModel.ReadScheduledLogAttributeHistoryAsync(
                                                                                  remoteConnection.MyriadDatabase,
                                                                                  stationId, startDateUtc.ToLocalTime(), endDateUtc.ToLocalTime(),
                                                                                  itemType, attributeType, attributeNumber, True, Nothing)
      ' A failed read is passed back wrapped, so the caller sees the original failure.
      If Not CommonMethods.IsSuccess(result) Then
        Return New ObjectResult(Of ScheduledLogHistoryResult)(result)
      End If

      '---------- Return result
      Dim scheduledLogHistoryResult = New ScheduledLogHistoryResult With {
        .StationId = stationId
      }

      ' RuleResults stays unset when the view model produced none. Otherwise it is copied into a
      ' new list.
      If mediaItemInfoViewModel.RulesResults IsNot Nothing Then
        scheduledLogHistoryResult.RuleResults = mediaItemInfoViewModel.RulesResults.ToList()
      End If

      ' This is assigned as returned and may be Nothing.
      scheduledLogHistoryResult.ScheduledLogHistory = mediaItemInfoViewModel.ScheduledLogHistory
      Return New ObjectResult(Of ScheduledLogHistoryResult)(scheduledLogHistoryResult)

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      Return New ObjectResult(Of ScheduledLogHistoryResult)(ex)
    Finally
      ___BRDebug.ExitMethod2(DebugMode.MethodTrace, "")
    End Try
  End Function

  Public Async Function ReadScheduledLogAttributeHistoryWithParams(stationId As Integer, params As ReadScheduledLogAttributeHistoryParams) _
    As Task(Of ObjectResult(Of ScheduledLogHistoryResult)) Implements IScheduleSr.ReadScheduledLogAttributeHistoryWithParams
    ' The null-conditional access keeps this trace call from throwing before the null check below.
    ___BRDebug.EnterMethod2(DebugMode.MethodTrace, $"stationId:{stationId}, startDateUtc:{params?.StartDateUtc}, endDateUtc{params?.EndDateUtc}")
    Try
      Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      remoteConnection.UpdateMessageReceivedDate()

      ' A missing parameter object gives a failed result with a resource message instead of a
      ' NullReferenceException. The connection has already been looked up and touched by this
      ' point.
      If params Is Nothing Then
        Return New ObjectResult(Of ScheduledLogHistoryResult)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParametersSuppliedText)
      End If

      Dim mediaItemViewModel = New MediaItemViewModel(Nothing, False)
      Dim mediaItemInfoViewModel As New MediaItemInfoViewModel(mediaItemViewModel, 0)
      ' This is the same read as above, but every filter, including the good-status flag, comes
      ' from params.
      Dim result = Await mediaItemInfoViewModel.ReadScheduledLogAttributeHistoryAsync(remoteConnection.MyriadDatabase,
                                                                                  stationId, params.StartDateUtc.ToLocalTime(), params.EndDateUtc.ToLocalTime(),
                                                                                  params.ItemType, params.AttributeType, params.AttributeNumber, params.OnlyGoodStatusItems, Nothing)
      If Not CommonMethods.IsSuccess(result) Then
        Return New ObjectResult(Of ScheduledLogHistoryResult)(result)
      End If

      '---------- Return result
      Dim scheduledLogHistoryResult = New ScheduledLogHistoryResult With {
        .StationId = stationId
      }
      If mediaItemInfoViewModel.RulesResults IsNot Nothing Then
        scheduledLogHistoryResult.RuleResults = mediaItemInfoViewModel.RulesResults.ToList()
      End If

      scheduledLogHistoryResult.ScheduledLogHistory = mediaItemInfoViewModel.ScheduledLogHistory
      Return New ObjectResult(Of ScheduledLogHistoryResult)(scheduledLogHistoryResult)

    Catch ex As Exception
      ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)
      Return New ObjectResult(Of ScheduledLogHistoryResult)(ex)
    Finally
      ___BRDebug.ExitMethod2(DebugMode.MethodTrace, "")
    End Try
  End Function

#End Region

#End Region

End Class
