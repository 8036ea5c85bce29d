' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' station log members that part 005's log pieces of the remote edit hub (ConnectionSr) call. They work
' on the same in-memory log as part 001's (items kept per station, read back in sequence order; an
' hour's sequence base is its UTC date and hour as yyyyMMddHH). No SQL Server runs here. An hour's
' mode is kept by its name; its items are timed one after another from the hour's start by their lengths.
Imports System.Globalization
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class LogItem

        ''' <summary>The UTC start of the hour the item is in (a function, so serialisers leave it out); MinValue when it has no place.</summary>
        Public Function SequenceBaseDateTimeUtc() As Date
            If ItemSequence Is Nothing OrElse ItemSequence.SequenceBase <= 0 Then Return Date.MinValue
            Return LogItemSequence.GetUtcDateTimeFromSequenceBase(ItemSequence.SequenceBase)
        End Function

    End Class

    Partial Public Class MyriadLog

        Private ReadOnly _HourModes As New Dictionary(Of Long, DbCoreShared.QaeModeEnum)

        Private Function FindItem(reference As Integer) As LogItem
            Return ItemsInOrder().FirstOrDefault(Function(i) i.Reference = reference)
        End Function

        ''' <summary>The items from the start to the end sequence, both included (no SQL filter applies here).</summary>
        Public Function ReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItemAdditionalInfoEnum, additionalWhereSql As String) As LogItems
            Return ReadItems(startSequence, endSequence, additionalInfo)
        End Function

        ''' <summary>A copy of the item before the one with this reference, or Nothing.</summary>
        Public Function ReadPreviousItem(reference As Integer, additionalInfo As LogItemAdditionalInfoEnum) As LogItem
            Dim items = ItemsInOrder()
            Dim index = items.FindIndex(Function(i) i.Reference = reference)
            Return If(index > 0, CloneObject.CloneEx(items(index - 1)), Nothing)
        End Function

        ''' <summary>A copy of the item after the one with this reference, or Nothing.</summary>
        Public Function ReadNextItem(reference As Integer, additionalInfo As LogItemAdditionalInfoEnum) As LogItem
            Dim items = ItemsInOrder()
            Dim index = items.FindIndex(Function(i) i.Reference = reference)
            Return If(index >= 0 AndAlso index < items.Count - 1, CloneObject.CloneEx(items(index + 1)), Nothing)
        End Function

        ''' <summary>The sequence of the log's first item; an empty sequence when the log is empty.</summary>
        Public Function ReadFirstSequence() As LogItemSequence
            Return If(ItemsInOrder().FirstOrDefault()?.ItemSequence, New LogItemSequence())
        End Function

        ''' <summary>The sequence of the log's last item; an empty sequence when the log is empty.</summary>
        Public Function ReadLastSequence() As LogItemSequence
            Return If(ItemsInOrder().LastOrDefault()?.ItemSequence, New LogItemSequence())
        End Function

        ''' <summary>The sequence of the next item after the one with this reference.</summary>
        Public Function ReadNextItemSequence(startReference As Integer) As LogItemSequence
            Return If(ReadNextItem(startReference, LogItemAdditionalInfoEnum.None)?.ItemSequence, New LogItemSequence())
        End Function

        ''' <summary>The sequence of the next item after this sequence.</summary>
        Public Function ReadNextItemSequence(startSequence As LogItemSequence) As LogItemSequence
            Dim item = ItemsInOrder().FirstOrDefault(Function(i) Compare(i.ItemSequence, startSequence) > 0)
            Return If(item?.ItemSequence, New LogItemSequence())
        End Function

        ''' <summary>The sequence of the next item of the type after the one with this reference.</summary>
        Public Function ReadNextItemSequence(startReference As Integer, itemType As MyriadItemTypes) As LogItemSequence
            Dim items = ItemsInOrder()
            Dim index = items.FindIndex(Function(i) i.Reference = startReference)
            Dim item = items.Skip(index + 1).FirstOrDefault(Function(i) CInt(i.ItemType) = CInt(itemType))
            Return If(If(index >= 0, item?.ItemSequence, Nothing), New LogItemSequence())
        End Function

        ''' <summary>The sequence of the previous item of the type before the one with this reference.</summary>
        Public Function ReadPreviousItemSequence(startReference As Integer, itemType As MyriadItemTypes) As LogItemSequence
            Dim items = ItemsInOrder()
            Dim index = items.FindIndex(Function(i) i.Reference = startReference)
            Dim item = items.Take(Math.Max(index, 0)).LastOrDefault(Function(i) CInt(i.ItemType) = CInt(itemType))
            Return If(item?.ItemSequence, New LogItemSequence())
        End Function

        ''' <summary>The sequence offset places after the given one in its hour.</summary>
        Public Function ReadItemSequenceByOffset(sequence As LogItemSequence, offset As Integer, silentMode As Boolean) As LogItemSequence
            Return ReadItemSequenceByOffset(sequence.SequenceBase, sequence.Sequence, offset, silentMode)
        End Function




        ''' <summary>Sets the flags of the item with this reference.</summary>
        Public Function SetItemFlags(logReference As Double, itemFlags As LogItemFlagsEnum, silentMode As Boolean) As Boolean
            Dim item = FindItem(CInt(logReference))
            If item Is Nothing Then Return False
            item.ItemFlags = itemFlags
            Return True
        End Function


        ''' <summary>Records the hour's mode, carried over by its name (a mode the log's modes lack is Unknown); False when the hour holds no item.</summary>
        Public Function ChangeHourMode(sequenceBase As Long, newHourMode As Object, silentMode As Boolean) As Boolean
            If HourItems(sequenceBase).Count = 0 Then Return False
            Dim name = If(newHourMode?.ToString(), "")
            SyncLock _HourModes
                _HourModes(sequenceBase) = If([Enum].IsDefined(GetType(DbCoreShared.QaeModeEnum), name), CType([Enum].Parse(GetType(DbCoreShared.QaeModeEnum), name), DbCoreShared.QaeModeEnum), DbCoreShared.QaeModeEnum.Unknown)
            End SyncLock
            Return True
        End Function

        ''' <summary>The item as its hour's start, with the mode recorded for the hour (Unknown when none is).</summary>
        Private Function HourStartWithMode(item As LogItem) As ILog.HourStartItem
            Dim start As ILog.HourStartItem = item
            SyncLock _HourModes
                start.HourMode = If(_HourModes.ContainsKey(item.ItemSequence.SequenceBase), _HourModes(item.ItemSequence.SequenceBase), DbCoreShared.QaeModeEnum.Unknown)
            End SyncLock
            Return start
        End Function

        ''' <summary>A new log item for the media item: its id, type, title, artists and length.</summary>
        Public Function GetNewLogItemFromMediaItem(mediaItem As MyriadMediaEngineCore6.MediaItem) As LogItem
            If mediaItem Is Nothing Then Return Nothing
            Dim item As New LogItem
            FillExistingLogItemFromMediaItem(item, mediaItem, FillLogItemChainTypeEnum.None)
            Return item
        End Function

        ''' <summary>Fills the log item with the media item's id, type, title, artists and length.</summary>
        Public Function FillExistingLogItemFromMediaItem(logItem As LogItem, mediaItem As MyriadMediaEngineCore6.MediaItem, chainType As FillLogItemChainTypeEnum) As Boolean
            If logItem Is Nothing OrElse mediaItem Is Nothing Then Return False
            logItem.MediaItem = mediaItem
            logItem.MediaId = mediaItem.MediaId
            logItem.ItemType = mediaItem.ItemType
            logItem.ItemTitle = mediaItem.ItemTitle
            logItem.Artists = mediaItem.Artists.ToList()
            logItem.TotalLength = mediaItem.TotalLength
            Return True
        End Function

        ''' <summary>An auto-hook item needs its hook media, which no media engine finds here: the item is left as it is.</summary>
        Public Function PopulateAutoHookLogItem(item As LogItem, silentMode As Boolean) As Boolean
            Return False
        End Function

        ''' <summary>A bulk change manager for the log, recording the reason while it is active.</summary>
        Public Function GetBulkChangeManager(reason As LogBulkChangeManager.BulkChangeManagerReasonEnum) As LogBulkChangeManager
            Return New LogBulkChangeManager(Me, reason)
        End Function

        ''' <summary>Gives the hour's items their estimated start and end from the hour's start; False when the hour holds no item.</summary>
        Public Function UpdateHourStartTimes(ByRef params As UpdateStartTimesStructure, silentMode As Boolean) As Boolean
            Dim items = HourItems(params.SequenceBase)
            If items.Count = 0 Then Return False
            SetEstimatedTimes(items, LogItemSequence.GetUtcDateTimeFromSequenceBase(params.SequenceBase))
            Return True
        End Function

        ''' <summary>Gives each item its estimated start and end, from the start and the lengths of the items before it; answers their total length.</summary>
        Friend Shared Function SetEstimatedTimes(items As IEnumerable(Of LogItem), start As Date) As TimeSpan
            Dim running = start
            For Each item In items
                item.EstimatedStartDateTimeUtc = running
                running += item.TotalLength
                item.EstimatedEndUtc = running
            Next
            Return running - start
        End Function

        ''' <summary>No listener requests are stored here, so none is found to update the item with.</summary>
        Public Function UpdateItemWithListenerRequestAsync(item As LogItem, lockSlotIfNoRequestFound As Boolean, updateHourTimings As Boolean) As Task(Of BooleanResult)
            Return Task.FromResult(New BooleanResult(False, "No listener request is stored"))
        End Function

    End Class

    Partial Public Class LogBulkChangeManager
        Implements IDisposable

        Public ReadOnly Property Log As MyriadLog
        Public ReadOnly Property Reason As BulkChangeManagerReasonEnum

        Public Sub New(log As MyriadLog, reason As BulkChangeManagerReasonEnum)
            Me.Log = log
            Me.Reason = reason
            log?.BeginBulkChange(reason)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Log?.FinishBulkChange(Reason)
        End Sub

    End Class

End Namespace
