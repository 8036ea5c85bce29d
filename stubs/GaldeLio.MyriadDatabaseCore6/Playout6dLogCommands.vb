' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library, which no registry serves: what part
' 001's LOG commands (Processor.LogCommands) ask of a station's log: an hour's items read, copied into another
' hour, deleted, their chain types set, adverts removed, all in the log's in-memory store; a log
' item's playing state and edit details (plain data). No traffic system's advert log and no schedule
' (clocks, rules) are here, so merging an advert log and automatic scheduling fail with that reason.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Public Enum LogItemPlayingStateEnum
        NotPlaying = 0
        Playing = 1
        Paused = 2
    End Enum

    <Flags>
    Public Enum LogItemStatusEnum
        Empty = 0
        ReadyToPlay = 1
        Played = 2
    End Enum

    ''' <summary>Why scheduling work is done.</summary>
    Public Enum ScheduleReasonEnum
        Unknown = 0
        User = 1
        LogCommand = 2
    End Enum

    Partial Public Class LogItem
        Public Property PlayedLength As TimeSpan
        Public Property PlayingState As LogItemPlayingStateEnum
        Public Property PlayingLocation As Integer
        Public Property AutoTrim As TimeSpan
        Public Property ItemStatus As LogItemStatusEnum
        Public Property CreatedDateTime As Date
        Public Property LastEditLocationId As Integer
        Public Property LastMajorEditAction As Integer
        Public Property StartOffset As TimeSpan
        Public Property ExtroOffset As TimeSpan
        Public Property ActualLength As TimeSpan
        Public Property VolumePoints As New List(Of MyriadMediaEngineCore6.MediaVolumePoint)
    End Class

    Partial Public Class LogItemSequence
        Public Sub New(sequenceBase As Long, sequence As Integer, reference As Integer)
            Me.New(sequenceBase, sequence)
            Me.Reference = reference
        End Sub
    End Class

    Partial Public Interface ILog
        ''' <summary>The first item of a log hour.</summary>
        Partial Class HourStartItem
            Public Property SequenceBase As Long
            Public Property Reference As Integer
            Public Overrides Function ToString() As String
                Return SequenceBase.ToString
            End Function
        End Class
    End Interface

    Partial Public Class MyriadLog

        ''' <summary>The log's importers' report levels.</summary>
        Public Enum ImportLogReportingEnum
            None = 0
            Errors = 1
            All = 2
            Silent = None
        End Enum

        ''' <summary>The hours from which to take the adverts (UTC).</summary>
        Public Class RemoveAdvertsParams
            Public ReadOnly Property StartHourUtc As Date
            Public ReadOnly Property EndHourUtc As Date
            Public ReadOnly Property SilentMode As Boolean
            Public ReadOnly Property Reason As ScheduleReasonEnum
            Public Sub New(startHourUtc As Date, endHourUtc As Date, silentMode As Boolean, user As MyriadUser, reason As ScheduleReasonEnum)
                _StartHourUtc = startHourUtc
                _EndHourUtc = endHourUtc
                _SilentMode = silentMode
                _Reason = reason
            End Sub
        End Class

        Public Class RemoveAdvertsResult
            Public Property Success As Boolean
            Public Property ItemsRemoved As Integer
            Public Overrides Function ToString() As String
                Return $"{Success}: {ItemsRemoved} removed"
            End Function
        End Class

        ''' <summary>The hours into which to merge the traffic system's advert log (UTC).</summary>
        Public Class MergeAdvertLogsParams
            Inherits RemoveAdvertsParams
            Public Sub New(startHourUtc As Date, endHourUtc As Date, silentMode As Boolean, user As MyriadUser, reason As ScheduleReasonEnum)
                MyBase.New(startHourUtc, endHourUtc, silentMode, user, reason)
            End Sub
        End Class

        Public Class MergeAdvertLogResult
            Public Property Success As Boolean
            Public Property Results As New List(Of String)
            Public Function GetResultsString() As String
                Return String.Join(Environment.NewLine, Results)
            End Function
        End Class

        ''' <summary>The station of the log, as the database holds it.</summary>
        Public ReadOnly Property StationInfo As StationInfo
            Get
                Return MyriadDatabase?.GetStationInfo(StationId)
            End Get
        End Property

        Private Shared Function HourBase(hour As Date) As Long
            Return LogItemSequence.GetSequenceBaseFromUtcDateTime(hour)
        End Function

        ''' <summary>The position after the last item of the hour.</summary>
        Public Shared Function GetSequenceWithLastIndex(hour As Date) As LogItemSequence
            Return New LogItemSequence(HourBase(hour), SequenceLastHourIndex)
        End Function

        ''' <summary>The items from the start to the end sequence, both included, read as copies (as a database read gives them).</summary>
        Public Function ReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItemAdditionalInfoEnum, filter As String, silentMode As Boolean) As LogItems
            Return ReadItems(startSequence, endSequence, additionalInfo)
        End Function

        ''' <summary>The first item of the hour; Nothing when the hour has none.</summary>
        Public Function ReadHourStartItem(hour As Date, silentMode As Boolean) As ILog.HourStartItem
            Dim first = HourItems(HourBase(hour)).FirstOrDefault()
            If first Is Nothing Then Return Nothing
            Return New ILog.HourStartItem With {.SequenceBase = first.ItemSequence.SequenceBase, .Reference = first.Reference}
        End Function

        ''' <summary>Writes the items as a new hour, in their order; False when the hour has items or an item cannot be written.</summary>
        Public Function AddHour(hourUtc As Date, items As LogItems, silentMode As Boolean, description As String, notify As Boolean, checkHourExists As Boolean) As Boolean
            Dim base = HourBase(hourUtc)
            If items Is Nothing OrElse HourItems(base).Any Then Return False
            Dim sequence = 0
            For Each item In items
                sequence += 1000
                item.Reference = 0
                item.ItemSequence = New LogItemSequence(base, sequence)
                If Not WriteNewItem(item, silentMode) Then Return False
            Next
            Return True
        End Function

        ''' <summary>Sets the chain type of every item of the sequence's hour; False when the hour has none.</summary>
        Public Function SetAllItemsInHourChainTypeAsync(sequence As LogItemSequence, chainType As LogItemChainTypeEnum, silentMode As Boolean) As Task(Of Boolean)
            Dim items = HourItems(sequence.SequenceBase)
            For Each item In items
                item.ChainType = chainType
            Next
            Return Task.FromResult(items.Any)
        End Function

        ''' <summary>Takes the adverts out of the hours from start to end.</summary>
        Public Function RemoveAdvertsAsync(params As RemoveAdvertsParams, progress As Object, silentMode As Boolean) As Task(Of RemoveAdvertsResult)
            Dim first = HourBase(params.StartHourUtc), last = HourBase(params.EndHourUtc)
            SyncLock _Items
                Dim removed = _Items.RemoveAll(Function(i) i.ItemSequence.SequenceBase >= first AndAlso i.ItemSequence.SequenceBase <= last AndAlso i.ItemType = MyriadItemTypes.Advert)
                Return Task.FromResult(New RemoveAdvertsResult With {.Success = True, .ItemsRemoved = removed})
            End SyncLock
        End Function

        ''' <summary>Merges the traffic system's advert log into the hours; no advert log is here.</summary>
        Public Function MergeAdvertLogAsync(params As MergeAdvertLogsParams, reporting As ImportLogReportingEnum, progress As Object) As Task(Of MergeAdvertLogResult)
            Dim result As New MergeAdvertLogResult
            result.Results.Add("No advert log to merge")
            Return Task.FromResult(result)
        End Function

    End Class

    ''' <summary>Fills log hours from the station's clocks (Res005ScheduleAutoSchedule.vb).</summary>
    Partial Public Class AutoSchedule

        Partial Public Class AutoScheduleParams
            Public ReadOnly Property Caller As Object
            Public ReadOnly Property Reason As ScheduleReasonEnum
            Public Property SilentMode As Boolean
            Public Property CurrentUser As MyriadUser
            Public Sub New(caller As Object, startHourUtc As Date, endHourUtc As Date, reason As ScheduleReasonEnum, progress As Object, options As Object)
                _Caller = caller
                FirstHourUtc = startHourUtc
                LastHourUtc = endHourUtc
                _Reason = reason
            End Sub
        End Class

        Public Class AutoScheduleResult
            Public Property SchedulingResult As Boolean
            Public Property Message As String = ""
        End Class

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property StationId As Integer

        Public Sub New(database As MyriadDatabase, stationId As Integer, progress As Object)
            _MyriadDatabase = database
            _StationId = stationId
        End Sub

        Public Function AutoSchedule(params As AutoScheduleParams) As AutoScheduleResult
            Return AutoScheduleAsync(params, Nothing).Result
        End Function

    End Class

End Namespace
