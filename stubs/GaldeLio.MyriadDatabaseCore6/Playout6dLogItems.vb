' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): a
' station log's items as the playout engine (part 001, its Web API log controller) reads and writes
' them. No SQL Server runs here: the items written to a log are kept in memory and read back, each
' read a copy, in sequence order; what nothing wrote reads empty.
Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>What else to read with the display items (nothing more is read here).</summary>
    Public Enum ReadDisplayItemsInfoEnum
        None = 0
        NoInfoItems = 1
    End Enum

    Partial Public Class LogItemSequence

        Public Sub New(sequenceBase As Long)
            Me.SequenceBase = sequenceBase
        End Sub

        ''' <summary>The item's place within its hour (the same number as Sequence).</summary>
        Public Property SequenceIndex As Integer
            Get
                Return Sequence
            End Get
            Set(value As Integer)
                Sequence = value
            End Set
        End Property

    End Class

    Partial Public Class LogItem
        Public Property ItemSequence As New LogItemSequence()
    End Class

    Partial Public Class LogItems

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of LogItem))
            If items IsNot Nothing Then AddRange(items)
        End Sub

    End Class

    Partial Public Class MyriadLog

        ''' <summary>The index that stands for the end of an hour in a sequence range.</summary>
        Public Shared ReadOnly Property SequenceLastHourIndex As Integer = Integer.MaxValue

        Private ReadOnly _Items As New List(Of LogItem)
        Private _LastReference As Integer

        Private Shared Function Compare(a As LogItemSequence, b As LogItemSequence) As Integer
            Dim c = a.SequenceBase.CompareTo(b.SequenceBase)
            Return If(c <> 0, c, a.Sequence.CompareTo(b.Sequence))
        End Function

        Private Function ItemsInOrder() As List(Of LogItem)
            SyncLock _Items
                Dim list = _Items.ToList()
                list.Sort(Function(a, b) Compare(a.ItemSequence, b.ItemSequence))
                Return list
            End SyncLock
        End Function

        Private Function HourItems(sequenceBase As Long) As List(Of LogItem)
            Return ItemsInOrder().Where(Function(i) i.ItemSequence.SequenceBase = sequenceBase).ToList()
        End Function

        ''' <summary>Writes a new item at its ItemSequence; it is refused without one or where another item is.</summary>
        Public Function WriteNewItem(item As LogItem, silentMode As Boolean) As Boolean
            If item Is Nothing OrElse item.ItemSequence Is Nothing Then Return False
            SyncLock _Items
                If _Items.Any(Function(i) Compare(i.ItemSequence, item.ItemSequence) = 0) Then Return False
                If item.Reference <= 0 Then
                    _LastReference += 1
                    item.Reference = _LastReference
                End If
                item.ItemSequence.Reference = item.Reference
                _Items.Add(item)
            End SyncLock
            Return True
        End Function

        ''' <summary>Copies of the items from the start to the end sequence, both included, as a database read gives each caller its own.</summary>
        Public Function ReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItemAdditionalInfoEnum) As LogItems
            Return New LogItems(ItemsInOrder().Where(Function(i) Compare(i.ItemSequence, startSequence) >= 0 AndAlso Compare(i.ItemSequence, endSequence) <= 0).Select(Function(i) GaldeLio.Common6.CloneObject.CloneEx(i)))
        End Function

        ''' <summary>Copies of the items of the hours from the start to the end hour, both included, as a database read gives each caller its own.</summary>
        Public Function ReadDisplayItemsForHoursAsync(startSequenceBase As Long, endSequenceBase As Long, silentMode As Boolean, info As ReadDisplayItemsInfoEnum) As Task(Of List(Of LogItem))
            Return Task.FromResult(StoredHourItems(startSequenceBase, endSequenceBase).Select(Function(i) GaldeLio.Common6.CloneObject.CloneEx(i)).ToList())
        End Function

        ''' <summary>The stored items of the hours from the start to the end hour, both included, which the store's own writes change.</summary>
        Friend Function StoredHourItems(startSequenceBase As Long, endSequenceBase As Long) As List(Of LogItem)
            Return ItemsInOrder().Where(Function(i) i.ItemSequence.SequenceBase >= startSequenceBase AndAlso i.ItemSequence.SequenceBase <= endSequenceBase).ToList()
        End Function

        ''' <summary>The first item written in the hour, or Nothing when the hour has none.</summary>
        Public Function ReadHourStartItem(sequenceBase As Long, silentMode As Boolean) As LogItem
            Return HourItems(sequenceBase).FirstOrDefault()
        End Function

        ''' <summary>The sequence of the item with this reference; a SequenceBase of 0 when there is none.</summary>
        Public Function ReadItemSequence(reference As Integer) As LogItemSequence
            Dim item = ItemsInOrder().FirstOrDefault(Function(i) i.Reference = reference)
            Return If(item?.ItemSequence, New LogItemSequence())
        End Function

        ''' <summary>The sequence of the item offset places after the start index in the hour; Reference 0 when there is none.</summary>
        Public Function ReadItemSequenceByOffset(sequenceBase As Long, startIndex As Integer, offset As Integer, silentMode As Boolean) As LogItemSequence
            Dim items = HourItems(sequenceBase).Where(Function(i) i.ItemSequence.Sequence >= startIndex).ToList()
            If offset < 0 OrElse offset >= items.Count Then Return New LogItemSequence()
            Return items(offset).ItemSequence
        End Function

        ''' <summary>A free sequence between the item before and this one; index 0 when there is no room.</summary>
        Public Function GetInsertSequenceBefore(sequence As LogItemSequence, silentMode As Boolean, allowHourStart As Boolean) As LogItemSequence
            Dim before = HourItems(sequence.SequenceBase).Where(Function(i) i.ItemSequence.Sequence < sequence.Sequence).
                Select(Function(i) i.ItemSequence.Sequence).DefaultIfEmpty(0).Max()
            Return Between(sequence.SequenceBase, before, sequence.Sequence)
        End Function

        ''' <summary>A free sequence between this item and the next; index 0 when there is no room.</summary>
        Public Function GetInsertSequenceAfter(sequence As LogItemSequence, silentMode As Boolean, allowHourEnd As Boolean) As LogItemSequence
            Dim after = HourItems(sequence.SequenceBase).Where(Function(i) i.ItemSequence.Sequence > sequence.Sequence).
                Select(Function(i) i.ItemSequence.Sequence).DefaultIfEmpty(SequenceLastHourIndex).Min()
            Return Between(sequence.SequenceBase, sequence.Sequence, after)
        End Function

        Private Shared Function Between(sequenceBase As Long, low As Integer, high As Integer) As LogItemSequence
            If CLng(high) - low < 2 Then Return New LogItemSequence(sequenceBase, 0)
            Return New LogItemSequence(sequenceBase, CInt((CLng(low) + high) \ 2))
        End Function

        ''' <summary>Sets the chain type of the item at this sequence; False when no item is there.</summary>
        Public Function SetItemChainTypeAsync(sequence As LogItemSequence, chainType As LogItemChainTypeEnum, silentMode As Boolean) As Task(Of Boolean) Implements ILog.SetItemChainTypeAsync
            Dim item = ItemsInOrder().FirstOrDefault(Function(i) Compare(i.ItemSequence, sequence) = 0)
            If item Is Nothing Then Return Task.FromResult(False)
            item.ChainType = chainType
            Return Task.FromResult(True)
        End Function

    End Class

End Namespace
