' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library, which no registry serves: what part
' 001's hub PlayoutManager asks of a station's log and of the database: display items read, chain
' types set, items deleted (softly: kept aside) and restored, in the log's in-memory store; a media
' item's images (those the stored item holds) and the database's description row.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>Which item to delete from a log, and how.</summary>
    Public Class DeleteLogItemParams
        Public Property Reference As Integer
        Public Property SoftDelete As Boolean
        Public Property DeleteVoiceLinkMediaItem As Boolean
        Public Sub New(reference As Integer, softDelete As Boolean)
            Me.Reference = reference
            Me.SoftDelete = softDelete
        End Sub
    End Class

    Partial Public Interface ILog
        Function ReadDisplayItemsAsync(startSequence As LogItemSequence, endSequence As LogItemSequence, info As ReadDisplayItemsInfoEnum?, silentMode As Boolean) As Task(Of ReadDisplayItemsResult)
        Function ReadDisplayItemsForHoursAsync(startSequenceBase As Long, endSequenceBase As Long, populateMissingSequences As Boolean, info As ReadDisplayItemsInfoEnum, cancelToken As Threading.CancellationToken?, silentMode As Boolean) As Task(Of List(Of LogItem))
        Function SetItemChainTypeAsync(sequence As LogItemSequence, chainType As LogItemChainTypeEnum, silentMode As Boolean) As Task(Of Boolean)
        Function DeleteItemAsync(params As DeleteLogItemParams, silentMode As Boolean) As Task(Of Boolean)
    End Interface

    Partial Public Class MyriadLog

        Private ReadOnly _SoftDeletedItems As New List(Of LogItem)

        Public Function ReadDisplayItemsAsync(startSequence As LogItemSequence, endSequence As LogItemSequence, info As ReadDisplayItemsInfoEnum?, silentMode As Boolean) As Task(Of ILog.ReadDisplayItemsResult) Implements ILog.ReadDisplayItemsAsync
            Return Task.FromResult(New ILog.ReadDisplayItemsResult With {.Items = ReadItems(startSequence, endSequence, LogItemAdditionalInfoEnum.None).ToList})
        End Function

        Public Function ReadDisplayItemsForHoursAsync(startSequenceBase As Long, endSequenceBase As Long, populateMissingSequences As Boolean, info As ReadDisplayItemsInfoEnum, cancelToken As Threading.CancellationToken?, silentMode As Boolean) As Task(Of List(Of LogItem)) Implements ILog.ReadDisplayItemsForHoursAsync
            Return ReadDisplayItemsForHoursAsync(startSequenceBase, endSequenceBase, silentMode, info)
        End Function

        ''' <summary>Takes the item out of the log; a soft delete keeps it aside so that it can be restored.</summary>
        Public Function DeleteItemAsync(params As DeleteLogItemParams, silentMode As Boolean) As Task(Of Boolean) Implements ILog.DeleteItemAsync
            SyncLock _Items
                Dim item = _Items.FirstOrDefault(Function(i) i.Reference = params.Reference)
                If item Is Nothing Then Return Task.FromResult(False)
                _Items.Remove(item)
                If params.SoftDelete Then _SoftDeletedItems.Add(item)
            End SyncLock
            Return Task.FromResult(True)
        End Function

        ''' <summary>Puts a softly deleted item back at its place; False when there is none or its place is taken.</summary>
        Public Function RestoreItemAsync(reference As Integer, silentMode As Boolean) As Task(Of Boolean)
            SyncLock _Items
                Dim item = _SoftDeletedItems.FirstOrDefault(Function(i) i.Reference = reference)
                If item Is Nothing OrElse _Items.Any(Function(i) Compare(i.ItemSequence, item.ItemSequence) = 0) Then Return Task.FromResult(False)
                _SoftDeletedItems.Remove(item)
                _Items.Add(item)
            End SyncLock
            Return Task.FromResult(True)
        End Function

    End Class

    Partial Public Class MyriadDatabaseBase
        ''' <summary>The database's description row.</summary>
        Public Property DatabaseDescription As New DatabaseDescription
    End Class

    Partial Public Class MyriadMedia
        ''' <summary>Copies of the stored media item's images, as a database read gives them (none when there is no such item).</summary>
        Public Function ReadItemImages(mediaId As Integer, silentMode As Boolean) As List(Of MyriadMediaEngineCore6.MediaImage)
            Return If(ReadItem(mediaId, True)?.ImageLocations.Select(Function(i) CloneObject.CloneEx(i)).ToList(), New List(Of MyriadMediaEngineCore6.MediaImage))
        End Function
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo

    Partial Public Class SmartInfoEngine
        ''' <summary>The smart information last received; none arrives here.</summary>
        Public Property SmartInfoWeatherReport As Weather.WeatherReport
        Public Property LatestTrafficReport As Traffic.TrafficReport
        Public Property LatestCustomTab1Report As Custom.CustomTabReport
    End Class

End Namespace
