' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): database
' members that part 005's log and schedule pieces of the remote edit hub (ConnectionSr) call. A log
' hour copy copies the items kept in memory for real; the log editor's actions are kept as the
' database's history; media items are read from the media library's store; a station export carries
' its own id; enabler features are not found here.
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6.SecurityLogging

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>A log editor's action as the history keeps it.</summary>
        Public Class LogEditorHistoryEntry
            Public Property Area As AppAreaIdsEnum
            Public Property EventId As ScheduledLogEventIdsEnum
            Public Property StationId As Integer
            Public Property FirstReference As String
            Public Property SecondReference As String
            Public Property Notes As String
            Public Property Status As DirectoryEventStatusEnum
            Public Property DateTimeUtc As Date
        End Class

        Private ReadOnly _LogEditorHistory As New List(Of LogEditorHistoryEntry)

        ''' <summary>The log editor's actions written to the history, oldest first.</summary>
        Public ReadOnly Property LogEditorHistory As List(Of LogEditorHistoryEntry)
            Get
                SyncLock _LogEditorHistory
                    Return _LogEditorHistory.ToList()
                End SyncLock
            End Get
        End Property

        Public Sub LogActionToHistory(area As AppAreaIdsEnum, eventId As ScheduledLogEventIdsEnum, stationId As Integer, item As Object, firstReference As String, secondReference As String, notes As String, status As DirectoryEventStatusEnum)
            SyncLock _LogEditorHistory
                _LogEditorHistory.Add(New LogEditorHistoryEntry With {.Area = area, .EventId = eventId, .StationId = stationId, .FirstReference = firstReference,
                    .SecondReference = secondReference, .Notes = notes, .Status = status, .DateTimeUtc = Date.UtcNow})
            End SyncLock
        End Sub

        Public Function GetSharedPlayoutLog(stationId As Integer) As MyriadLog
            Return GetSharedPlayoutLog(stationId, True)
        End Function

        Public Function GetStationSettings(stationId As Integer) As StationSettings
            Return GetStationSettings(stationId, True)
        End Function

    End Class

    Partial Public Class MyriadDatabaseBase

        ''' <summary>Whether a station has a feature enabled: never, as no enabler code is found here.</summary>
        Public Function IsStationFeatureEnabledAsync(stationId As Integer, feature As Stations.EnablerCodeFeaturesFlags) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

    End Class

    Partial Public Class MyriadMedia

        ''' <summary>The item as stored (one copy serves every station here), or a failed result when there is none.</summary>
        Public Function ReadItemAsync(mediaId As Integer, stationId As Integer, additionalInfo As Object, Optional silentMode As Boolean = True) As Task(Of ObjectResult(Of MyriadMediaEngineCore6.MediaItem))
            Return ReadItemAsync(mediaId)
        End Function

    End Class

    ''' <summary>A database connection; the playout database is one.</summary>
    Public MustInherit Class MyriadDBConn
    End Class

    Partial Public Class MyriadDatabaseBase
        Inherits MyriadDBConn
    End Class

    Partial Public Class DbCoreShared

        ''' <summary>Copies the source log's hours into the destination log's hours, item by item in order.</summary>
        Public Shared Function CopyLogHour(sourceLog As MyriadLog, destinationLog As MyriadLog, params As CopyLogHourParams) As BooleanResult
            If sourceLog Is Nothing OrElse destinationLog Is Nothing OrElse params Is Nothing Then Return New BooleanResult(False, "Nothing to copy")
            Dim copied = 0
            For hourOffset As Integer = 0 To Math.Max(params.NumberOfHours, 1) - 1
                Dim sourceBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(params.SourceStartUtc.AddHours(hourOffset))
                Dim destinationBase = LogItemSequence.GetSequenceBaseFromUtcDateTime(params.DestinationStartUtc.AddHours(hourOffset))
                For Each item In sourceLog.ReadItems(New LogItemSequence(sourceBase, 0), New LogItemSequence(sourceBase, MyriadLog.SequenceLastHourIndex), LogItemAdditionalInfoEnum.AllInfoRequested)
                    Dim copy As New LogItem
                    copy.SetXml(item.Xml())
                    copy.Reference = 0
                    copy.ItemSequence = New LogItemSequence(destinationBase, item.ItemSequence.Sequence)
                    If Not destinationLog.WriteNewItem(copy, True) Then Return New BooleanResult(False, "An item is already at the destination's place")
                    copied += 1
                Next
            Next
            Return New BooleanResult(copied > 0)
        End Function

    End Class

    Partial Public Class DbCoreMethods

        ''' <summary>A clock whose lines are the log items (their references cleared).</summary>
        Public Shared Function ConvertLogItemsToClock(stationId As Integer, items As LogItems, resetScheduledItems As Boolean) As Schedule.Clock
            Dim clock As New Schedule.Clock With {.StationId = stationId}
            For Each item In If(items, New LogItems)
                Dim line As New LogItem
                line.SetXml(item.Xml())
                line.Reference = 0
                clock.ClockItems.Add(line)
            Next
            Return clock
        End Function

    End Class

    Partial Public Class MyriadLog

        Public Function ReadItem(reference As Integer) As LogItem
            Return ReadItem(reference, LogItemAdditionalInfoEnum.None)
        End Function

        ''' <summary>Replaces the stored item of the same reference.</summary>
        Public Function WriteItem(item As LogItem, updateDeepValues As Boolean) As Boolean
            Return WriteItem(Nothing, Nothing, New WriteItemParams(item))
        End Function

        ''' <summary>Deletes every item of the hours in the range; False when none was there.</summary>
        Public Function DeleteHoursAsync(params As DeleteHoursParams, reporting As ImportLogReportingEnum, progress As Object) As Task(Of Boolean)
            If params Is Nothing Then Return Task.FromResult(False)
            Dim first = LogItemSequence.GetSequenceBaseFromUtcDateTime(params.FirstHourUtc)
            Dim last = LogItemSequence.GetSequenceBaseFromUtcDateTime(params.LastHourUtc)
            Dim removed As Integer
            SyncLock _Items
                removed = _Items.RemoveAll(Function(i) i.ItemSequence.SequenceBase >= first AndAlso i.ItemSequence.SequenceBase <= last)
            End SyncLock
            Return Task.FromResult(removed > 0)
        End Function

        ''' <summary>The media attributes of the hours' items: the items' media ids (no attributes are stored here).</summary>
        Public Function ReadLogItemsMediaAttributesForHoursAsync(params As ReadLogItemsMediaAttributesParams, Optional cancelToken As Object = Nothing) As Task(Of ObjectResult(Of List(Of LogItemsMediaAttributes)))
            If params Is Nothing Then Return Task.FromResult(New ObjectResult(Of List(Of LogItemsMediaAttributes))(Nothing, "No parameters were supplied"))
            Dim first = LogItemSequence.GetSequenceBaseFromUtcDateTime(params.StartHourUtc)
            Dim last = LogItemSequence.GetSequenceBaseFromUtcDateTime(params.EndHourUtc)
            Return Task.FromResult(New ObjectResult(Of List(Of LogItemsMediaAttributes))(ItemsInOrder().
                Where(Function(i) i.ItemSequence.SequenceBase >= first AndAlso i.ItemSequence.SequenceBase <= last).
                Select(Function(i) New LogItemsMediaAttributes With {.Reference = i.Reference, .MediaId = i.MediaId}).ToList()))
        End Function

        ''' <summary>A log analysis needs the scheduled-log history of SQL Server: no point is added.</summary>
        Public Sub PopulateLogAnalysis(analysis As LogAnalysisResult, params As Object)
        End Sub

        ''' <summary>Category analysis needs the play history of SQL Server, which is not here.</summary>
        Public Function PrepareCategoryAnalysisHistoryAsync(params As PrepareCategoryAnalysisHistoryParams) As Task(Of ObjectResult(Of PrepareCategoryAnalysisHistoryResult))
            Return Task.FromResult(New ObjectResult(Of PrepareCategoryAnalysisHistoryResult)(Nothing, "No play history is reachable"))
        End Function

        Public Function PopulateCategoryAnalysisPredictionsAsync(params As PrepareCategoryAnalysisHistoryParams, predictions As List(Of ItemDayHourCount)) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, "No play history is reachable"))
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.StationExports

    Partial Public Interface IStationExportSettings
        ''' <summary>The export's own id, by which a scheduling run names the exports it sends the log to.</summary>
        Property Guid As Guid
    End Interface

    Partial Public Class StationExportSettingsBase
        Public Property Guid As Guid = System.Guid.NewGuid() Implements IStationExportSettings.Guid
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Research

    Partial Public Class ResearchEngine

        ''' <summary>How much of a media item research reads.</summary>
        Public ReadOnly Property GetMediaDesiredInformationLevel As MyriadCore6.MediaItemAdditionalInfoEnum

        ''' <summary>Research on an item needs its play and test history from SQL Server, which is not here.</summary>
        Public Function ResearchMediaItemAsync(item As MyriadMediaEngineCore6.MediaItem, params As ResearchItemParams, silentMode As Boolean, download As Boolean) As Task(Of MediaItemResearch)
            Return Task.FromResult(Of MediaItemResearch)(Nothing)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule

    Partial Public MustInherit Class ScheduleRangeParams
        Public Property Progress As Object
        Public Property SilentMode As Boolean
    End Class

    ''' <summary>What a clock sets for itself.</summary>
    Public Class ClockSettings
        Public Property OverrideStationRules As Boolean
    End Class

    Partial Public Class Clock
        Public Property Settings As New ClockSettings
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule.Rules

    Public NotInheritable Class AvailableRules
        ''' <summary>The rules a station's rules may hold for the item type: no rule kinds are defined here.</summary>
        Public Shared Function GetAvailableRules(itemType As MyriadCore6.MyriadItemTypes, schedulePlusFeaturesEnabled As Boolean) As List(Of AvailableRuleItem)
            Return New List(Of AvailableRuleItem)
        End Function
    End Class

    Public NotInheritable Class StationRulesShared
        ''' <summary>The rules sets that share a name with another in the list.</summary>
        Public Shared Function CheckStationRulesListForConflicts(rules As List(Of StationRules)) As Integer
            If rules Is Nothing Then Return 0
            Return rules.GroupBy(Function(r) If(r.RulesName, "").ToUpperInvariant()).Where(Function(g) g.Count() > 1).Sum(Function(g) g.Count())
        End Function
    End Class

End Namespace
