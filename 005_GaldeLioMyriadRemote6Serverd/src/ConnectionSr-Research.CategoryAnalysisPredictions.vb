Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6

Partial Public Class ConnectionSr

    ''' <summary>
    ''' Whether Schedule Pro is enabled is checked for the station the calling connection has
    ''' selected (_Connection.StationId). The history itself is prepared on the playout log for the
    ''' stationId argument.
    ''' </summary>
    Public Async Function PrepareCategoryAnalysisHistory(ByVal stationId As System.Int32, ByVal params As MyriadDatabaseCore6.MyriadLog.PrepareCategoryAnalysisHistoryParams) As System.Threading.Tasks.Task(Of ObjectResult(Of MyriadDatabaseCore6.MyriadLog.PrepareCategoryAnalysisHistoryResult)) Implements IAnalysisSr.PrepareCategoryAnalysisHistory
        Using EnterExitDebugging("stationId" & stationId, "PrepareCategoryAnalysisHistory")

            Try
                ' The caller's RemoteConnection is found from the SignalR connection id. If this
                ' lookup or any later step throws, the exception lands in the Catch below.
                Dim _Connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                ' This runs before the feature check, so it also happens for requests that are
                ' then refused.
                _Connection.UpdateMessageReceivedDate()

                'Check feature is enabled
                If Not Await _Connection.MyriadDatabase.IsStationFeatureEnabledAsync(_Connection.StationId, EnablerCodeFeaturesFlags.ScheduleProAllowed) Then
                    Append("Does not have Schedule Pro feature")
                    ' This failure result has only FailMessage set and carries no exception,
                    ' unlike the one built in the Catch.
                    Return New ObjectResult(Of MyriadDatabaseCore6.MyriadLog.PrepareCategoryAnalysisHistoryResult) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ThisStationNotEnabledForScheduleProSoNotAbleToShowCategoryAnalysisInformationText}
                End If

                ' The playout log's result is returned to the caller unchanged.
                Return Await GetPlayoutLog(stationId).PrepareCategoryAnalysisHistoryAsync(params)

            Catch ex As Exception
                ' Every exception in the Try is reported with the same "couldn't find connection"
                ' text, including ones thrown by the playout log.
                ReportError(Nothing, "couldn't find connection", ex, True)
                ' The exception is wrapped in a failed result, so the hub call still completes
                ' instead of faulting.
                Return New ObjectResult(Of MyriadDatabaseCore6.MyriadLog.PrepareCategoryAnalysisHistoryResult)(False, ex)
            End Try

        End Using
    End Function

    ''' <summary>
    ''' The playout log call returns only a BooleanResult, so the predictions come from whatever it
    ''' leaves in populateParams.Predictions. The success result hands back that same list object.
    ''' </summary>
    Public Async Function PopulateCategoryAnalysisPredictionsAsync(ByVal stationId As System.Int32, ByVal prepareParams As MyriadDatabaseCore6.MyriadLog.PrepareCategoryAnalysisHistoryParams, ByVal populateParams As PopulateCategoryAnalysisParams) As System.Threading.Tasks.Task(Of ObjectResult(Of System.Collections.Generic.List(Of MyriadDatabaseCore6.ItemDayHourCount))) Implements IAnalysisSr.PopulateCategoryAnalysisPredictionsAsync
        Using EnterExitDebugging("stationId" & stationId, "PopulateCategoryAnalysisPredictionsAsync")

            Try
                Dim _Connection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
                _Connection.UpdateMessageReceivedDate()

                'Check feature is enabled
                If Not Await _Connection.MyriadDatabase.IsStationFeatureEnabledAsync(_Connection.StationId, EnablerCodeFeaturesFlags.ScheduleProAllowed) Then
                    Append("Does not have Schedule Pro feature")
                    Return New ObjectResult(Of System.Collections.Generic.List(Of MyriadDatabaseCore6.ItemDayHourCount)) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ThisStationNotEnabledForScheduleProSoNotAbleToShowCategoryAnalysisInformationText}
                End If

                ' If populateParams is Nothing, reading Predictions throws, and the Catch below
                ' turns that into a failed result.
                Dim _Result As BooleanResult = Await GetPlayoutLog(stationId).PopulateCategoryAnalysisPredictionsAsync(prepareParams, populateParams.Predictions)
                If Not CommonMethods.IsSuccess(_Result) Then
                    ' A failed BooleanResult is rewrapped in the list-typed result, so the caller
                    ' gets the playout log's outcome and no list.
                    Return New ObjectResult(Of List(Of MyriadDatabaseCore6.ItemDayHourCount))(_Result)
                End If

                ' The list that was passed in is returned here, after the playout log has worked
                ' on it.
                Return New ObjectResult(Of List(Of MyriadDatabaseCore6.ItemDayHourCount))(populateParams.Predictions)

            Catch ex As Exception
                ReportError(Nothing, "couldn't find connection", ex, True)
                Return New ObjectResult(Of List(Of MyriadDatabaseCore6.ItemDayHourCount))(False, ex)
            End Try

        End Using

    End Function

End Class
