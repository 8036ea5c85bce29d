' Stand-in for the maker's GaldeLio.MyriadRemote6.Core and GaldeLio.MyriadPlayoutCore6 libraries (not
' served by any registry): the members of the remote edit hub's service contracts that part 005's log,
' schedule, reports, play history and research pieces of ConnectionSr implement, each with the signature
' of its implementation, and the parameter and result classes the contracts hold. Declarations and plain data.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.Schedule
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports Newtonsoft.Json.Linq
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadDatabaseCore6.Schedule.Rules
Imports GaldeLio.MyriadDatabaseCore6.Reports.SchedulingReports
Imports GaldeLio.MyriadDatabaseCore6.Research
Imports GaldeLio.MyriadDatabaseCore6.Scheduling
Imports GaldeLio.MyriadDatabaseCore6.SecurityLogging

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface ILogSr

        Class UpdateItemWithListenerRequestParams
            Public Property Reference As Integer
            Public Property LockSlotIfNoRequestFound As Boolean
            Public Property UpdateHourTimings As Boolean
        End Class

        Function ReadLogFirstSequence(stationId As Integer) As LogItemSequenceResult
        Function ReadLogPreviousItemSequenceByItemType(stationId As Integer, startReference As Integer, itemType As MyriadItemTypes) As LogItemSequenceResult
        Function ReadLogNextItemSequenceFromSequence(stationId As Integer, startSequence As LogItemSequence) As LogItemSequenceResult
        Function ReadLogNextItemSequenceFromReference(stationId As Integer, startReference As Integer) As LogItemSequenceResult
        Function ReadLogNextItemSequenceByItemType(stationId As Integer, startReference As Integer, itemType As MyriadItemTypes) As LogItemSequenceResult
        Function ReadLogLastSequence(stationId As Integer) As LogItemSequenceResult
        Function ReadLogHourStartItemFromDate(stationId As Integer, hourDateTime As Date) As ObjectResult(Of ILog.HourStartItem)
        Function ReadLogItemSequenceByOffsetFromOffset(stationId As Integer, sequence As LogItemSequence, offset As Integer) As LogItemSequenceResult
        Function ReadLogItemSequenceByOffsetFromIndex(stationId As Integer, sequenceBase As Integer, sequenceIndex As Integer, offset As Integer) As LogItemSequenceResult
        Function ReadLogFirstItemSequenceAfterTime(stationId As Integer, startTime As Date) As LogItemSequenceResult
        Function ReadLogItemSequence(stationId As Integer, reference As Integer) As LogItemSequenceResult
        Function GetNewLogItemFromMediaId(stationId As Integer, mediaId As Integer) As ObjectResult(Of LogItem)
        Function SetLogItemFlags(stationId As Integer, logReference As Double, itemFlags As LogItemFlagsEnum) As BooleanResult
        Function SetLogItemLocked(stationId As Integer, logReference As Double, isLocked As Boolean) As BooleanResult
        Function ChangeLogHourMode(stationId As Integer, sequenceBase As Integer, newHourMode As QaeModeEnum) As BooleanResult
        Function PopulateAutoHookLogItem(stationId As Integer, item As LogItem) As ObjectResult(Of LogItem)
        Function GetBulkChangeManager(stationId As Integer, reason As LogBulkChangeManager.BulkChangeManagerReasonEnum) As ObjectResult(Of LogBulkChangeManager)
        Function IsBulkChangeActive(stationId As Integer) As BooleanResult
        Function UpdateHourStartTimes(stationId As Integer, ByRef params As UpdateStartTimesStructure) As BooleanResult
        Function FillExistingLogItemFromMediaItem(logItem As LogItem, mediaItem As MediaItem, chainType As MyriadLog.FillLogItemChainTypeEnum) As ObjectResult(Of LogItem)
        Function GetNewLogItemFromMediaItem(stationId As Integer, mediaItem As MediaItem) As ObjectResult(Of LogItem)
        Function ReadLogHourStartItems(stationId As Integer, startHourUtc As Date, endHourUtc As Date) As Task(Of ObjectResult(Of List(Of ILog.HourStartItem)))
        Function ReadLogDisplayItems(stationId As Integer, startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ObjectResult(Of ILog.ReadDisplayItemsResult))
        Function DeleteLogItemWithParams(stationId As Integer, params As DeleteLogItemParams) As Task(Of BooleanResult)
        Function RestoreLogItemAsync(stationId As Integer, reference As Integer) As Task(Of BooleanResult)
        Function DeleteLogItemAsync(stationId As Integer, reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of BooleanResult)
        Function UpdateItemWithListenerRequestAsync(stationId As Integer, params As GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr.UpdateItemWithListenerRequestParams) As Task(Of BooleanResult)
        Function SetAllLogItemsInHourChainTypeAsync(stationId As Integer, startSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult)
        Function ReadLogPreviousItem(stationId As Integer, reference As Integer, additionalInfo As LogItemAdditionalInfoEnum) As ObjectResult(Of LogItem)
        Function ReadLogItem(stationId As Integer, reference As Integer, additionalInfo As LogItemAdditionalInfoEnum) As ObjectResult(Of LogItem)
        Function ReadLogNextItem(stationId As Integer, reference As Integer, additionalInfo As LogItemAdditionalInfoEnum) As ObjectResult(Of LogItem)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr
        Function ReadLogItemsFromCount(stationId As Integer, startSequence As LogItemSequence, numberItems As Integer, additionalInfo As LogItemAdditionalInfoEnum, additionalWhereSql As String) As ObjectResult(Of LogItems)
        Function ReadLogHourStartItemFromSequence(stationId As Integer, sequenceBase As Integer) As ObjectResult(Of ILog.HourStartItem)
        Function LogActionToLogHistory(stationId As Integer, eventId As ScheduledLogEventIdsEnum, firstReference As String, secondReference As String, notes As String, success As DirectoryEventStatusEnum) As VoidResult
        Function BeginBulkChange(stationId As Integer) As VoidResult
        Function FinishBulkChange(stationId As Integer) As VoidResult
        Function CopyHour(sourceStationId As Integer, destStationId As Integer, params As CopyLogHourParams) As BooleanResult
        Function ReadLogItemsFromSequence(stationId As Integer, startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItemAdditionalInfoEnum, additionalWhereSql As String) As ObjectResult(Of LogItems)
        Function RunDuplicateMediaReport(params As DuplicateMediaReportParams) As Task(Of ObjectResult(Of List(Of DuplicateMediaResult)))
        Function RunTopItemTestedItemsReport(params As TopItemTestedItemsReportParams) As Task(Of ObjectResult(Of List(Of ReportItem)))
        Function RunMostPlayedItemsReport(params As IReportsSr.MostPlayedReportParams) As Task(Of ObjectResult(Of List(Of ReportItem)))
        Function ReadResearchForMediaItem(mediaId As Integer, params As ResearchItemParams) As Task(Of objectresult(Of MediaItemResearch))
        Function GetNewClockWithSettings(stationId As Integer, settings As NewClockSettings) As Task(Of ObjectResult(Of Clock))
        Function ReadStationsItemCounts(stationId As Integer) As Task(Of ObjectResult(Of List(Of ItemCountStructure)))
        Function ReadRuleSets(stationId As Integer, itemType As MediaItemTypes, setType As Rules.RuleSet.SetTypeEnum, setReference? As Integer, attributeNumber? As Integer, ensureHasAllRules As Boolean) As Task(Of ObjectResult(Of List(Of Rules.RuleSet)))
        Function GetNewStationRules(stationId As Integer, setToDefaults As Boolean) As Task(Of ObjectResult(Of Rules.StationRules))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IVoiceTracksSr
        Function ReadLogItemsMediaAttributesForHours(stationId As Integer, params As ReadLogItemsMediaAttributesParams) As Task(Of ObjectResult(Of List(Of LogItemsMediaAttributes)))
        Function GetLogAnalysisCharacteristicPoints(stationId As Integer, analysis As LogAnalysisResult, params As MyriadLog.PopulateLogAnalysisParams) As Task(Of ObjectResult(Of List(Of LogAnalysisResult.BucketResult)))
        Function ImportGoogleVoiceCredentialsFromStagingArea(stationId As Integer, filename As String) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IScheduleSr

        Class AutoScheduleLogByTaskParams
            Inherits AutoSchedule.AutoScheduleParams
            Public Property StationId As Integer?
            Public Property SendToStationExports As Boolean
            Public Property StationExportReferences As List(Of Guid)
            Public Property SendToStationExportsOrder As List(Of Scheduling.ScheduleLogParams.StationExportsDisplayTask)
        End Class

        Class CheckStationRulesListParams
            Public Property Rules As List(Of StationRules)
        End Class

        Class CheckStationRulesListResult
            Inherits ResultBase
            Public Property ConflictCount As Integer
            Public Property Rules As List(Of StationRules)
        End Class

        Class DeleteHoursParams
            Inherits MyriadLog.DeleteHoursParams
        End Class

        Class ReadItemTestedRejectedItemsReportParams
            Public Property StationId As Integer = -1
            Public Property StartDateTimeUtc As Date
            Public Property EndDateTimeUtc As Date
            Public Property ReportType As Integer
            Public Property Reference As Integer
        End Class

        Class ReadScheduledLogMediaItemReportParams
            Public Property StationId As Integer = -1
            Public Property StartDateTimeUtc As Date
            Public Property EndDateTimeUtc As Date
            Public Property MediaId As Integer
        End Class

        Class RemoveAdvertsFromLogByTaskParams
            Inherits Schedule.ScheduleRangeParams
            Public Property StationId As Integer?
        End Class

        Class ScheduleCounts
            Public Property MaximumNumberOfClocks As Integer?
            Public Property MaximumNumberOfStationRules As Integer?
            Public Property NumberCurrentlyEnabledClocks As Integer
            Public Property NumberCurrentlyEnabledStationRules As Integer
        End Class

        Class ScheduledLogReportParams
            Public Property StationId As Integer = -1
            Public Property StartDateTimeUtc As Date
            Public Property EndDateTimeUtc As Date
        End Class

        Class UnScheduleLogByTaskParams
            Inherits Scheduling.UnScheduleParams
            Public Property StationId As Integer?
        End Class

        Class UpdateClockItemsStartTimesResult
            Inherits ResultBase
            Public Sub New()
                Success = True
            End Sub
            Public Sub New(ex As Exception)
                SetError(Nothing, ex)
            End Sub
            Public Property ResultTimeSpan As TimeSpan
            Public Property Items As New List(Of LineInfo)
            ''' <summary>A clock line's start.</summary>
            Public Class LineInfo
                Public Property Reference As Integer
                Public Sub New(item As LogItem)
                    Reference = If(item?.Reference, 0)
                End Sub
            End Class
        End Class

        Class ReadClockParams
            Public Property ClockReference As Integer
            Public Property AttributesStationId As Integer
            Public Property ExpandClockInClock As Boolean
            Public Property PopulateLogItemInfo As Boolean
        End Class

        Function DeleteHoursFromLog(params As IScheduleSr.DeleteHoursParams, callbackId As Integer) As Task(Of Common6.BooleanResult)
        Function ReadScheduleCounts() As Task(Of ObjectResult(Of IScheduleSr.ScheduleCounts))
        Function ReadClockName(clockReference As Integer) As Task(Of StringResult)
        Function ReadClockInfos(stationId As Integer) As Task(Of ObjectResult(Of List(Of ClockInfo)))
        Function ReadClockNames(stationId As Integer) As Task(Of ObjectResult(Of List(Of Tuple(Of Integer, String))))
        Function ReadClockShowTitles(stationId As Integer) As Task(Of ObjectResult(Of List(Of String)))
        Function ReadClockShowPresenters() As Task(Of ObjectResult(Of List(Of (Integer, String))))
        Function WriteClock(jClock As Newtonsoft.Json.Linq.JObject) As Task(Of GaldeLio.Common6.IntegerResult)
        Function ReadClock(clockReference As Integer, attributesStationId As Integer, expandClockInClock As Boolean) As Task(Of GaldeLio.Common6.ObjectResult(Of Clock))
        Function ReadClockWithParams(params As GaldeLio.MyriadPlayoutCore6.Connections.RES.IScheduleSr.ReadClockParams) As System.Threading.Tasks.Task(Of GaldeLio.Common6.ObjectResult(Of Clock))
        Function ReadClockAssignmentSetInfos(stationId As Integer, includeDeleted As Boolean) As Task(Of ObjectResult(Of List(Of ClockAssignmentSetInfo)))
        Function ReadClockAssignmentSet(setReference As Integer, stationId As Integer) As Task(Of ObjectResult(Of ClockAssignmentSet))
        Function UpdateClockItemsStartTimes(jClock As JObject, defaultStationRulesCriteria As Storage.AllItemTypeCategoryCriteria, runningStartTime As TimeSpan, iterationNumber As Integer) As Task(Of IScheduleSr.UpdateClockItemsStartTimesResult)
        Function ReadDefaultClockAssignmentSetReference(stationId As Integer) As Task(Of IntegerResult)
        Function RestoreClockAssignmentSet(stationId As Integer, setReference As Integer) As Task(Of BooleanResult)
        Function ReadScheduleItemsModifiedSince(stationId As Integer, itemType As GaldeLio.MyriadDatabaseCore6.Schedule.IScheduleElement.ScheduleElementType, modifiedSinceUtc As Date?) As Task(Of ObjectResult(Of List(Of ScheduleItemsModifiedSinceResult)))
        Function SetClockAssignmentSetAsDefault(stationId As Integer, setReference As Integer) As Task(Of BooleanResult)
        Function DeleteClockAssignmentSet(stationId As Integer, setReference As Integer) As Task(Of BooleanResult)
        Function WriteDeckItemSchedulingChanges(items As List(Of MediaDeckItem)) As Threading.Tasks.Task(Of BooleanResult)
        Function ShuffleDeckItems(itemType As MediaItemTypes, categoryNumber As Integer) As Threading.Tasks.Task(Of ObjectResult(Of List(Of Tuple(Of Integer, Integer))))
        Function SquashDeck(itemType As MediaItemTypes, categoryNumber As Integer) As Threading.Tasks.Task(Of BooleanResult)
        Function ReadStationRules(rulesReference As Integer) As Task(Of ObjectResult(Of StationRules))
        Function ReadStationRulesInformation() As Task(Of ObjectResult(Of List(Of StationRulesInformation)))
        Function ReadAllStationRulesInformation(stationId As Integer, includeDeleted As Boolean) As Task(Of ObjectResult(Of List(Of StationRulesInformation)))
        Function WriteStationRules(jRules As JObject) As Task(Of IntegerResult)
        Function ReadScheduledLogHourInformationReport(params As IScheduleSr.ScheduledLogReportParams) As Task(Of ObjectResult(Of List(Of ReportItem)))
        Function ReadScheduledLogWarningsReport(params As IScheduleSr.ScheduledLogReportParams) As Task(Of ObjectResult(Of List(Of ReportItem)))
        Function SetStationRulesAsDefault(stationId As Integer, rulesReference As Integer) As Task(Of BooleanResult)
        Function ReadScheduledLogSummaryReport(params As IScheduleSr.ScheduledLogReportParams) As Task(Of ObjectResult(Of List(Of ReportItem)))
        Function ReadScheduledLogDiscrepancyReport(params As IScheduleSr.ScheduledLogReportParams) As Task(Of ObjectResult(Of List(Of ReportItem)))
        Function ReadItemTestedRejectedItemsReport(params As IScheduleSr.ReadItemTestedRejectedItemsReportParams) As Task(Of ObjectResult(Of List(Of ReportItem)))
        Function ReadScheduledLogListenerRequestsReport(params As IScheduleSr.ScheduledLogReportParams) As Threading.Tasks.Task(Of ObjectResult(Of List(Of ReportItem)))
        Function ReadScheduledLogMediaItemReport(params As IScheduleSr.ReadScheduledLogMediaItemReportParams) As Threading.Tasks.Task(Of ObjectResult(Of List(Of ReportItem)))
        Function ReadScheduledLogHistoryWithParams(stationId As Integer, params As ReadScheduledLogHistoryParams) As Task(Of ObjectResult(Of ScheduledLogHistoryResult))
        Function ReadScheduledLogHistoryAndWarnings(mediaId As Integer, stationId As Integer, testDateUtc As Date, ignoreLogReference As Integer) As Task(Of ObjectResult(Of ScheduledLogHistoryResult))
        Function ReadScheduledLogHistory(stationId As Integer, startDateUtc As Date, endDateUtc As Date, mediaId As Integer, artists As List(Of Integer)) As Task(Of ObjectResult(Of ScheduledLogHistoryResult))
        Function ReadScheduledLogAttributeHistory(stationId As Integer, startDateUtc As DateTime, endDateUtc As DateTime, itemType As MyriadCore6.MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As Task(Of ObjectResult(Of ScheduledLogHistoryResult))
        Function ReadScheduledLogAttributeHistoryWithParams(stationId As Integer, params As ReadScheduledLogAttributeHistoryParams) As Task(Of ObjectResult(Of ScheduledLogHistoryResult))
        Function UnScheduleLog(params As UnScheduleParams, callbackId As Integer) As Task(Of ObjectResult(Of UnScheduleResult))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IFavouritesSr
        Function ReadFavouritesSet(setsType As GaldeLio.MyriadDatabaseCore6.DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IReportsSr

        Class MostPlayedReportParams
            Public Property StationId As Integer = -1
            Public Property StartDateTimeUtc As Date
            Public Property EndDateTimeUtc As Date
        End Class

        Function RunClockAssignmentsReport(params As ClockAssignmentsReportParams) As Task(Of ObjectResult(Of List(Of ReportItem)))
        Function RunAiVoiceLinkCreationReport(params As ScheduledLog.AiVoiceLinkCreationReportParams) As Task(Of ObjectResult(Of List(Of ReportItem)))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IAnalysisSr
        Function PopulateCategoryAnalysisPredictionsAsync(stationId As System.Int32, prepareParams As MyriadDatabaseCore6.MyriadLog.PrepareCategoryAnalysisHistoryParams, populateParams As PopulateCategoryAnalysisParams) As System.Threading.Tasks.Task(Of ObjectResult(Of System.Collections.Generic.List(Of MyriadDatabaseCore6.ItemDayHourCount)))
        Function PrepareCategoryAnalysisHistory(stationId As System.Int32, params As MyriadDatabaseCore6.MyriadLog.PrepareCategoryAnalysisHistoryParams) As System.Threading.Tasks.Task(Of ObjectResult(Of MyriadDatabaseCore6.MyriadLog.PrepareCategoryAnalysisHistoryResult))
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface ISecuritySr
        Function DeleteStationRules(rulesReference As Integer) As Task(Of BooleanResult)
        Function ReadDefaultStationRules(stationId As Integer) As Task(Of ObjectResult(Of GaldeLio.MyriadDatabaseCore6.Schedule.Rules.StationRules))
        Function WriteStationRulesWithFlags(jRules As JObject, flags As GaldeLio.MyriadDatabaseCore6.Schedule.Storage.WriteFlags) As Task(Of IntegerResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface ICallbackSr
        Sub OnProgressDisplayOnCurrentActionCaptionChanged(sender As Object, caption As String)
        Sub OnProgressActionAdded(sender As Object, action As ProgressItem)
        Sub OnProgressActionItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    End Interface

End Namespace
