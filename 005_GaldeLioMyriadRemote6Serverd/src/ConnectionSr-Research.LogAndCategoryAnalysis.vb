' Compiled only when SCHEDULE_PRO is defined, these SignalR hub methods serve log and category
' analysis to remote clients. Each method follows the same path: it finds the RemoteConnection for
' the calling session and refreshes its last-message date. It then checks that the Schedule Pro
' feature is enabled for that connection's station, and only after that calls the MyriadLog
' returned by GetPlayoutLog for the requested stationId. Failures come back inside an
' ObjectResult, either as a fail message or as an exception, rather than being thrown to the
' client.
#If SCHEDULE_PRO Then

Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadLog
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadRemote6.Core


Partial Public Class ConnectionSr
    Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)


#Region "Research & Analysis"

    ''' <summary>
    ''' Fills a LogAnalysisResult that the caller supplies and returns that same object. A missing
    ''' analysis is rejected before the connection is looked up or the feature is checked.
    ''' </summary>
    Public Async Function PopulateLogAnalysis(stationId As Integer, analysis As LogAnalysisResult, populateParams As PopulateLogAnalysisParams) As Task(Of ObjectResult(Of LogAnalysisResult)) Implements ISessionSr.PopulateLogAnalysis
        DebugEnter()
        Try
            If (analysis Is Nothing) Then
                Return New ObjectResult(Of LogAnalysisResult)(New Exception(My.Resources.PlayoutStringResources.NoAnalysisProvidedToPopulateText))
            End If

            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' Marks the session as active, so every analysis request counts as a received message.
            remoteConnection.UpdateMessageReceivedDate()

            ' If the feature is not enabled, the method returns a result with FailMessage set
            ' instead of an exception, and no playout log is touched.
            Dim proEnabled = Await remoteConnection.MyriadDatabase.IsStationFeatureEnabledAsync(remoteConnection.StationId, EnablerCodeFeaturesFlags.ScheduleProFeatureEnabler)
            If (proEnabled = False) Then
                DebugPrint("Does not have Schedule Pro feature")
                Return New ObjectResult(Of LogAnalysisResult) With {.FailMessage = My.Resources.PlayoutStringResources.ThisStationNotEnabledForScheduleProSoNotAbleToShowLogAnalysisText}
            End If

            ' The analysis is changed in place by the playout log, so the object passed in is the
            ' one returned.
            GetPlayoutLog(stationId).PopulateLogAnalysis(analysis, populateParams)
            Return New ObjectResult(Of LogAnalysisResult)(analysis)
        Catch ex As Exception
            ' Every exception lands here, including one from the connection lookup or the feature
            ' check, so the client always gets a failed ObjectResult that carries the exception.
            Report("couldn't find connection", ex)
            Return New ObjectResult(Of LogAnalysisResult)(False, ex)
        Finally
            DebugExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Combines a read with the population step that PopulateLogAnalysis uses: it reads the log
    ''' items with their media attributes for the requested hours, then builds and fills a new
    ''' analysis from them.
    ''' </summary>
    Public Async Function ReadLogAnalysis(stationId As Integer, readParams As ReadLogItemsMediaAttributesParams, populateParams As PopulateLogAnalysisParams) As Task(Of ObjectResult(Of LogAnalysisResult)) Implements ISessionSr.ReadLogAnalysis
        DebugEnter("stationId" & stationId)
        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            Dim proEnabled = Await remoteConnection.MyriadDatabase.IsStationFeatureEnabledAsync(remoteConnection.StationId, EnablerCodeFeaturesFlags.ScheduleProFeatureEnabler)
            If (proEnabled = False) Then
                DebugPrint("Does not have Schedule Pro feature")
                Return New ObjectResult(Of LogAnalysisResult) With {.FailMessage = My.Resources.PlayoutStringResources.ThisStationNotEnabledForScheduleProSoNotAbleToShowLogAnalysisText}
            End If

            Dim playoutLog As MyriadLog = GetPlayoutLog(stationId)
            Dim logItems = Await playoutLog.ReadLogItemsMediaAttributesForHoursAsync(readParams)
            ' A non-empty fail or exception message from the read is passed back as this method's
            ' result, and no analysis is built.
            If (logItems?.FailOrExceptionMessage > "") Then
                Return New ObjectResult(Of LogAnalysisResult)(logItems)
            End If
            ' The read items are put into the new analysis before it is populated, so population
            ' works over exactly the items just read.
            Dim analysis As New LogAnalysisResult With {.Items = logItems.Result}
            playoutLog.PopulateLogAnalysis(analysis, populateParams)
            Return New ObjectResult(Of LogAnalysisResult)(analysis)
        Catch ex As Exception
            Report("couldn't find connection", ex)
            Return New ObjectResult(Of LogAnalysisResult)(False, ex)
        Finally
            DebugExitMethod("stationId" & stationId)
        End Try
    End Function


    Public Async Function ReadCategoryAnalysisSummary(stationId As Integer, params As ReadCategoryAnalysisParams) As Task(Of ObjectResult(Of CategoriesAnalysisResults)) Implements ISessionSr.ReadCategoryAnalysisSummary
        DebugEnter("stationId" & stationId)
        Try
            Dim remoteConnection As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            remoteConnection.UpdateMessageReceivedDate()

            Dim proEnabled = Await remoteConnection.MyriadDatabase.IsStationFeatureEnabledAsync(remoteConnection.StationId, EnablerCodeFeaturesFlags.ScheduleProFeatureEnabler)
            If (proEnabled = False) Then
                DebugPrint("Does not have Schedule Pro feature")
                Return New ObjectResult(Of CategoriesAnalysisResults) With {.FailMessage = My.Resources.PlayoutStringResources.ThisStationNotEnabledForScheduleProSoNotAbleToShowCategoryAnalysisInformationText}
            End If

            ' The playout log's own result is returned directly, so its fail messages reach the
            ' client unchanged.
            Return Await GetPlayoutLog(stationId).ReadCategoryAnalysisSummaryAsync(params.StartDateLocal, params.EndDateLocal, params.ItemType)
        Catch ex As Exception
            Report("couldn't find connection", ex)
            Return New ObjectResult(Of CategoriesAnalysisResults)(False, ex)
        Finally
            DebugExitMethod("stationId" & stationId)
        End Try
    End Function


#End Region


End Class

#End If
