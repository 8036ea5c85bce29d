' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' scheduling, deck, report and research types that part 005's log, schedule, reports and research
' pieces of the remote edit hub (ConnectionSr) pass and return (plain data), and the log refresh task,
' which gives a range of a station's log items the title, artists and length of their media items.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>An item's scheduled-log history and the rule results it gave.</summary>
    Public Class ScheduledLogHistoryResult
        Public Property MediaId As Integer
        Public Property StationId As Integer
        Public Property RuleResults As New List(Of Object)
        Public Property ScheduledLogHistory As New List(Of Object)
    End Class

    Public Class ReadScheduledLogHistoryParams
        Public Property MediaId As Integer
        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date
        Public Property Artists As New List(Of Integer)
        Public Property OnlyGoodStatusItems As Boolean
    End Class

    Public Class ReadScheduledLogAttributeHistoryParams
        Public Property StartDateUtc As Date
        Public Property EndDateUtc As Date
        Public Property ItemType As MediaItemTypes
        Public Property AttributeType As MyriadMediaEngineCore6.AttributeTypeInfo.AttributesTypeEnum
        Public Property AttributeNumber As Integer
        Public Property OnlyGoodStatusItems As Boolean
    End Class

    ''' <summary>What a log hour copy takes: the hours and who copies them.</summary>
    Public Class CopyLogHourParams
        Public Property SourceStartUtc As Date
        Public Property DestinationStartUtc As Date
        Public Property NumberOfHours As Integer = 1
        Public Property DirectoryDatabase As Object
        Public Property CurrentUser As MyriadUser
    End Class

    ''' <summary>A log analysis and its characteristic points.</summary>
    Public Class LogAnalysisResult
        Public Property CharacteristicPoints As New List(Of BucketResult)
        Public Class BucketResult
            Public Property Name As String = ""
            Public Property Value As Double
        End Class
    End Class

    Public Class ReadLogItemsMediaAttributesParams
        Public Property StartHourUtc As Date
        Public Property EndHourUtc As Date
    End Class

    Public Class LogItemsMediaAttributes
        Public Property Reference As Integer
        Public Property MediaId As Integer
    End Class

    Public Class PopulateCategoryAnalysisParams
        Public Property Predictions As New List(Of ItemDayHourCount)
    End Class

    Public Class UpdateStartTimesStructure
        Public Property SequenceBase As Long
    End Class

    ''' <summary>A count of items for a day and hour.</summary>
    Public Class ItemDayHourCount
        Public Property Day As DayOfWeek
        Public Property Hour As Integer
        Public Property Count As Integer
    End Class

    Partial Public Class MyriadLog

        Public Enum FillLogItemChainTypeEnum
            None = 0
        End Enum

        Public Class PopulateLogAnalysisParams
        End Class

        Public Class PrepareCategoryAnalysisHistoryParams
            Public Property StartDateLocal As Date
            Public Property EndDateLocal As Date
            Public Property ItemType As MediaItemTypes
        End Class

        Public Class PrepareCategoryAnalysisHistoryResult
        End Class

    End Class

    Partial Public Class MyriadMedia

        ''' <summary>A media item's file details, or why they could not be read.</summary>
        Public Class ReadMediaItemFileInfoResult
            Inherits ResultBase
            Public Property FileName As String = ""
            Public Property FileSize As Long
            Public Sub New()
            End Sub
            Public Sub New(errorMessage As String, ex As Exception)
                Success = False
                FailMessage = errorMessage
                Exception = ex
            End Sub
        End Class

        ''' <summary>A previous version of a media item.</summary>
        Public Class DeletedItemInfo
            Public Property MediaId As Integer
            Public Property DeletedDateUtc As Date
        End Class

    End Class

    ''' <summary>Mixes a log hour down to one file: no media engine is here to do it.</summary>
    Public Class LogHourMixdownMyriadTask
        Inherits MyriadTasks.ResLogUnreachableTaskBase
        Protected Overrides ReadOnly Property Unreachable As String
            Get
                Return "No media engine is reachable to mix the hour down"
            End Get
        End Property
        Public Class LogHourMixdownTaskParams
            Public Property StationId As Integer
            Public Property HourUtc As Date
            Public Property MediaId As Integer
            Public Property DestinationType As DestinationTypeEnum
            Public Property Filepath As String = ""
        End Class
    End Class

    ''' <summary>Publishes a log hour's mixdown to Mixcloud, which is not reachable here.</summary>
    Public Class PublishLogHourToMixcloudMyriadTask
        Inherits MyriadTasks.ResLogUnreachableTaskBase
        Protected Overrides ReadOnly Property Unreachable As String
            Get
                Return "Mixcloud is not reachable"
            End Get
        End Property
        Public Class PublishLogHourToMixcloudTaskParams
            Public Property StationId As Integer
            Public Property HourUtc As Date
        End Class
    End Class

    Partial Public Class SecurityLogging
        Public Enum ScheduledLogEventIdsEnum
            None = 0
        End Enum
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.MyriadTasks

    ''' <summary>Refreshes a range of hours of a station's log: each item re-reads its title, artists and length from its media item.</summary>
    Public Class RefreshLogMyriadTask
        Inherits SchedulingMyriadTaskBase
        Public Class LogRefreshParams
            Public Property StartHourUtc As Date
            Public Property EndHourUtc As Date
            Public Property Progress As Object
        End Class
        Public Class RefreshLogTaskParams
            Public Property RefreshParams As LogRefreshParams
            Public Property StationId As Integer
        End Class

        Private _Params As LogRefreshParams

        ''' <summary>A refresh task with its progress list, to which the hub adds its action.</summary>
        Public Sub New()
            Progress = New ProgressClass
        End Sub

        Protected Overrides Function Prepare(params As Object) As String
            Dim taskParams = TryCast(params, RefreshLogTaskParams)
            If taskParams?.RefreshParams Is Nothing Then Return "No refresh parameters were supplied"
            _Params = taskParams.RefreshParams
            StationId = taskParams.StationId
            Return Nothing
        End Function

        Protected Overrides Async Function RunAsync() As Task(Of BooleanResult)
            Dim log = MyriadDatabase.GetSharedPlayoutLog(StationId, True)
            For Each item In log.StoredHourItems(LogItemSequence.GetSequenceBaseFromUtcDateTime(_Params.StartHourUtc), LogItemSequence.GetSequenceBaseFromUtcDateTime(_Params.EndHourUtc))
                Dim media = MyriadDatabase.Media.ReadItem(item.MediaId, True)
                If media Is Nothing Then Continue For
                item.ItemTitle = media.ItemTitle
                item.Artists = media.Artists.ToList()
                item.TotalLength = media.TotalLength
            Next
            Await ReportHoursChangedAsync(log)
            Return New BooleanResult(True)
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule

    Public Class ClockInfo
        Public Property ClockReference As Integer
        Public Property ClockName As String = ""
        Public Property StationId As Integer
    End Class

    Public Class ItemCountStructure
        Public Property CategoryNumber As Integer
        Public Property Count As Integer
    End Class

    Public Class NewClockSettings
        Public Property ClockName As String
        Public Property StationRulesReference As Integer
    End Class

    Public Class ScheduleAdvertsByTaskParams
        Public Property StationId As Integer = -1
        Public Property FirstHourUtc As Date
        Public Property LastHourUtc As Date
    End Class

    ''' <summary>A schedule element written or deleted since a time.</summary>
    Public Class ScheduleItemsModifiedSinceResult
        Public Property Reference As Integer
        Public Property ModifiedDateUtc As Date
    End Class

    ''' <summary>A named set of scheduling settings for a station.</summary>
    Public Class SchedulingPreset
        Public Property StationId As Integer
        Public Property PresetName As String = ""
        Public Property Settings As Scheduling.ScheduleLogSettings
    End Class

    Partial Public Interface IScheduleElement
        ''' <summary>The kinds of schedule element.</summary>
        Enum ScheduleElementType
            Clock = 0
            ClockAssignmentSet = 1
            StationRules = 2
        End Enum
    End Interface

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class ClockAssignmentSet
        Implements Schedule.IScheduleElement
        Public Property IsDeleted As Boolean
        Public ReadOnly Property ElementName As String Implements Schedule.IScheduleElement.ElementName
            Get
                Return SetName
            End Get
        End Property
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule

    Partial Public Class Clock
        Implements IScheduleElement
        Public ReadOnly Property ElementName As String Implements IScheduleElement.ElementName
            Get
                Return ClockName
            End Get
        End Property
        Public Property StationRulesReference As Integer
        Public Property ShowTitle As String = ""
        Public Property IsAdvancedClock As Boolean
        Public Property ClockItems As New List(Of LogItem)

        ''' <summary>Marks the clock as an advanced one; False when it already was.</summary>
        Public Function ConvertToAdvancedClock(database As Object) As Boolean
            If IsAdvancedClock Then Return False
            IsAdvancedClock = True
            Return True
        End Function
    End Class

    Partial Public Class Storage

        Public Class AllItemTypeCategoryCriteria
            Public Property SongCategoryCriteria As Object
            Public Property LinkCategoryCriteria As Object
            Public Property VirtualSongCategoryCriteria As Object
        End Class

        ''' <summary>The running time while a clock's item start times are worked out.</summary>
        Public Class UpdateClockRunningInfo
            Public Property RunningStartTime As TimeSpan
            Public Property IterationNumber As Integer
        End Class

        ''' <summary>A new rule of the numbered kind.</summary>
        Public Shared Function GetNewRule(ruleNumber As Integer) As Rules.RuleBase
            Return New Rules.RuleBase With {.RuleNumber = ruleNumber}
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule.Rules

    ''' <summary>A rule a station's rules may hold.</summary>
    Public Class AvailableRuleItem
        Public Property RuleNumber As Integer
        Public Property Name As String = ""
    End Class

    Public Class RuleBase
        Public Property RuleNumber As Integer
    End Class

    ''' <summary>The category criteria station rules set.</summary>
    Public Class StationRulesSettings
        Public Property SongCategoryCriteria As Object
        Public Property LinkCategoryCriteria As Object
        Public Property VirtualSongCategoryCategories As Object
    End Class

    ''' <summary>A station's scheduling rules.</summary>
    Public Class StationRules
        Implements IScheduleElement
        Public ReadOnly Property ElementName As String Implements IScheduleElement.ElementName
            Get
                Return RulesName
            End Get
        End Property
        Public Property RulesReference As Integer
        Public Property RulesName As String = ""
        Public Property StationId As Integer
        Public Property IsDefault As Boolean
        Public Property IsDeleted As Boolean
        Public Property Settings As New StationRulesSettings
    End Class

    Public Class StationRulesInformation
        Implements IScheduleElement
        Public ReadOnly Property ElementName As String Implements IScheduleElement.ElementName
            Get
                Return RulesName
            End Get
        End Property
        Public Property RulesReference As Integer
        Public Property RulesName As String = ""
        Public Property StationId As Integer
        Public Property IsDefault As Boolean
    End Class

    Public Class RuleSet
        Public Enum SetTypeEnum
            None = 0
        End Enum
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Media

    Public Enum ShiftTypeEnum
        None = 0
    End Enum

    Public Class CategoryDeckShifts
        Public Property ItemType As MediaItemTypes
        Public Property CategoryNumber As Integer
        Public Property ShiftType As ShiftTypeEnum
    End Class

    Public Class MediaDeckItem
        Public Property MediaId As Integer
        Public Property CategoryNumber As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Scheduling

    Public Class ScheduleLogSettings
    End Class

    ''' <summary>What an unscheduling run did, or why it failed.</summary>
    Public Class UnScheduleResult
        Public Property UnSchedulingResult As Boolean
        Public Property FailureReason As String = ""
        Public Sub New()
        End Sub
        Public Sub New(result As Boolean, Optional failureReason As String = "")
            UnSchedulingResult = result
            Me.FailureReason = failureReason
        End Sub
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class AutoSchedule

        Partial Public Class AutoScheduleParams
            ''' <summary>Parameters a client sends (read from its JSON).</summary>
            Public Sub New()
            End Sub
        End Class

        Partial Public Class AutoScheduleResult
            Public Sub New()
            End Sub
            Public Sub New(schedulingResult As Boolean)
                Me.SchedulingResult = schedulingResult
            End Sub
        End Class

    ''' <summary>What the checks before scheduling found.</summary>
    Public Class PreScheduleCheckResult
        Inherits ResultBase
        Public Sub New()
            Success = True
        End Sub
        Public Sub New(failMessage As String)
            Success = False
            Me.FailMessage = failMessage
        End Sub
    End Class


    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports

    Public Class DuplicateMediaReportParams
        Public Property StationId As Integer
    End Class

    Public Class DuplicateMediaResult
        Public Property MediaIds As New List(Of Integer)
    End Class

    Public Class TopItemTestedItemsReportParams
        Public Property StationId As Integer
        Public Property ItemType As MediaItemTypes
        Public Property StartDateTimeUtc As Date
        Public Property EndDateTimeUtc As Date
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports.SchedulingReports

    Public Class ClockAssignmentsReportParams
        Public Property StationId As Integer
        Public Property StartDateTimeUtc As Date
        Public Property EndDateTimeUtc As Date
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Reports.ScheduledLog

    Public Class AiVoiceLinkCreationReportParams
        Public Property StationId As Integer
        Public Property StartDateTimeUtc As Date
        Public Property EndDateTimeUtc As Date
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Research

    Public Class MediaItemResearch
        Public Property MediaId As Integer
        Public Property MediaItemViewModel As Object
        Public Property MediaItemInfoViewModel As Object
    End Class

    Public Class ResearchItemParams
        Public Property StationId As Integer
    End Class

End Namespace
