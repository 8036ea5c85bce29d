' Exposes a station's playout log over Web API: two actions read a range of log hours, two insert
' a new item built from a media id, and one changes an item's chain type. Each action first bumps
' a per-action counter, then resolves the station (with -1 standing for the first active station)
' and its shared playout log. It then validates its inputs step by step and returns early with a
' resource message on the first failure. Metrics live only on SharedInstance, so the controller
' instances the framework builds through the parameterless constructor leave SharedMetrics unset
' and every action reaches the counters through SharedInstance.
Imports System.ComponentModel
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayout6d.My.Resources

Namespace Connections.Api
Public Class LogController
    Inherits ApiController

    ''' <summary>
    ''' Built once for the type with the Boolean constructor; it is the only instance in this code
    ''' whose SharedMetrics is assigned.
    ''' </summary>
    Shared ReadOnly SharedInstance As New LogController(True)

    ''' <summary>
    ''' Stays Nothing on every instance made with the parameterless constructor, which is why
    ''' actions never read their own copy.
    ''' </summary>
    Friend SharedMetrics As ObjectWatcher

    Sub New()

    End Sub

    Sub New(isSharedInstance As Boolean)
        ' A False argument leaves SharedMetrics as Nothing, so only a True call yields a usable
        ' watcher.
        If isSharedInstance Then SharedMetrics = New ObjectWatcher(Me, True, True)
    End Sub

    ''' <summary>
    ''' Read a range of items in the log
    ''' </summary>
    <HttpGet()>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Function ReadItems(stationId As Integer, startSequenceBase As Integer, endSequenceBase As Integer, additionalInfo As LogItemAdditionalInfoEnum) As ObjectResult(Of MyriadDatabaseCore6.LogItems)
        Debug.EnterMethod($"")
        ' Counts calls under the "RESTCount" category keyed by the action name, before any
        ' validation, so rejected requests are counted too.
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf(ReadItems))

        ' Zero or negative start bases are rejected before the log is touched.
        If startSequenceBase <= 0 Then
            Debug.ExitMethod("No start sequence")
            Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, PlayoutStringResources.InvalidStartsequencebaseText)
        End If

        ' An end of 0 means a single hour: start 5 with end 0 reads hour 5 through hour 5.
        If endSequenceBase = 0 Then endSequenceBase = startSequenceBase

        ' Checked after defaulting the end, so start 7 with end 3 fails while start 7 with end 0
        ' becomes 7..7.
        If startSequenceBase > endSequenceBase Then
            Debug.ExitMethod("start was greater than the end")
            Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, PlayoutStringResources.StartsequencebaseGreaterThanEndsequencebaseText)
        End If

        ' -1 is the sentinel for the first active station; any other value is passed through
        ' unchanged.
        If stationId = -1 Then stationId = My.Application.GetFirstActiveStationId()

        Dim log = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
        If log Is Nothing Then
            Debug.ExitMethod("Station/Log not found")
            Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, PlayoutStringResources.StationLogNotFoundText)
        End If

        ' The start is built from the base alone, while the end pairs its base with
        ' MyriadLog.SequenceLastHourIndex so the range runs through the last index of the end
        ' hour.
        Dim result = log.ReadItems(New LogItemSequence(startSequenceBase), New LogItemSequence(endSequenceBase, MyriadLog.SequenceLastHourIndex), additionalInfo)
        If result Is Nothing Then
            Debug.ExitMethod("result: no items found")
            ' An empty read returns Nothing rather than an ObjectResult with a message, so callers
            ' get no error text in this case.
            Return Nothing
        End If

        Debug.ExitMethod($"result: number items:{result.Count.ToString}")
        Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(result)
    End Function

    ''' <summary>
    ''' Read a range of items in the log for display purposes
    ''' </summary>
    <HttpGet()>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Async Function ReadDisplayItems(stationId As Integer, startSequenceBase As Integer, endSequenceBase As Integer) As Task(Of ObjectResult(Of MyriadDatabaseCore6.LogItems))
        Debug.EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf(ReadDisplayItems))

        If startSequenceBase <= 0 Then
            Debug.ExitMethod("No start sequence")
            Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, PlayoutStringResources.InvalidStartsequencebaseText)
        End If

        If endSequenceBase = 0 Then endSequenceBase = startSequenceBase

        If startSequenceBase > endSequenceBase Then
            Debug.ExitMethod("start was greater than the end")
            Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, PlayoutStringResources.StartsequencebaseGreaterThanEndsequencebaseText)
        End If

        If stationId = -1 Then stationId = My.Application.GetFirstActiveStationId()

        Dim log = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
        If log Is Nothing Then
            Debug.ExitMethod("Station/Log not found")
            Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(Nothing, PlayoutStringResources.StationLogNotFoundText)
        End If

        ' Unlike ReadItems, the raw bases go straight to the hour-based display read with False
        ' and ReadDisplayItemsInfoEnum.None, and no additionalInfo is taken from the caller.
        Dim result = Await log.ReadDisplayItemsForHoursAsync(startSequenceBase, endSequenceBase, False, ReadDisplayItemsInfoEnum.None)
        If result Is Nothing Then
            Debug.ExitMethod("result: no items found")
            Return Nothing
        End If

        Debug.ExitMethod($"result: number items:{result.Count.ToString}")
        ' The async read's result is wrapped in a new LogItems so the return type matches
        ' ReadItems.
        Return New ObjectResult(Of MyriadDatabaseCore6.LogItems)(New MyriadDatabaseCore6.LogItems(result))
    End Function

    ''' <summary>
    ''' Insert a new media item in the log
    ''' </summary>
    ''' <param name="mediaId">Item to add to the log, if positive then it will add a MediaItem. If negative then it will be seen as an externalId and looked up in the protocol</param>
    <HttpPut()>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Function InsertMediaItem(stationId As Integer, logHourSequence As Integer, positionIndex As Integer, mediaId As Integer) As BooleanResult
        Debug.EnterMethod($"stationId: {stationId}, logReference: {logHourSequence.ToString}, positionIndex: {positionIndex.ToString}, mediaId: {mediaId}")
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf(InsertMediaItem))

        ' Only the hour sequence is range-checked here; positionIndex is left to the offset lookup
        ' below.
        If logHourSequence <= 0 Then
            Debug.ExitMethod("Invalid logHourSequence")
            Return New BooleanResult(False, PlayoutStringResources.InvalidLoghoursequenceText)
        End If

        If stationId = -1 Then stationId = My.Application.GetFirstActiveStationId()

        Dim log = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
        If log Is Nothing Then
            Debug.ExitMethod("Station/Log not found")
            Return New BooleanResult(False, PlayoutStringResources.StationLogNotFoundText)
        End If

        With log
            ' The hour start item is used only as an existence check for the requested hour.
            Dim hourItem = .ReadHourStartItem(logHourSequence, True)
            If hourItem Is Nothing Then
                Debug.ExitMethod("hour not found")
                Return New BooleanResult(False, PlayoutStringResources.HourNotFoundText)
            End If

            ' Looks up the item at positionIndex within the hour (offset from index 0); a zero
            ' Reference means no item exists at that position.
            Dim insertAfterSeq = .ReadItemSequenceByOffset(logHourSequence, 0, positionIndex, True)
            If insertAfterSeq.Reference = 0 Then
                Debug.ExitMethod("Insert location not found")
                Return New BooleanResult(False, PlayoutStringResources.InsertLocationNotFoundText)
            End If

            ' The sequence of the item at that position is handed to GetInsertSequenceBefore,
            ' which yields the slot the new item takes.
            Dim insertSequence = .GetInsertSequenceBefore(insertAfterSeq, False, True)
            ' Both parts of the new sequence must be positive; either being zero or negative means
            ' no slot could be made.
            If insertSequence.SequenceBase <= 0 Or insertSequence.SequenceIndex <= 0 Then
                Debug.ExitMethod("insert position could not be created")
                Return New BooleanResult(False, PlayoutStringResources.InsertPositionCouldNotBeCreatedText)
            End If

            Dim newItem = .GetNewLogItemFromMediaId(mediaId)
            If newItem Is Nothing Then
                Debug.ExitMethod("log item could not be created for mediaId")
                Return New BooleanResult(False, PlayoutStringResources.LogItemCouldNotBeCreatedForMediaidText)
            End If

            ' The computed slot must be set on the item before writing, otherwise WriteNewItem
            ' would not receive the position found above.
            newItem.ItemSequence = insertSequence

            Dim result = .WriteNewItem(newItem, True)
            Debug.ExitMethod($"result: {result.ToString}")
            Return New BooleanResult(result)
        End With
    End Function

    ''' <summary>
    ''' Insert the item to play after the current main item finishes.
    ''' </summary>
    <HttpPut()>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Function InsertMediaItemNext(stationId As Integer, mediaId As Integer) As BooleanResult
        Debug.EnterMethod($"stationId: {stationId},  mediaId: {mediaId}")
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf(InsertMediaItemNext))

        ' Unlike the other actions, the station is found through Commands.Processor using the id
        ' as a string, and -1 is not mapped to the first active station here.
        Dim activeStation = Commands.Processor.GetActiveStation($"{stationId}")
        If activeStation Is Nothing Then
            Debug.ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        ' The debug message and the returned message come from different resources here.
        If activeStation.Qae Is Nothing Then
            Debug.ExitMethod(PlayoutStringResources.NoQaeText)
            Return New BooleanResult(False, PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        With activeStation
            ' A station whose QAE is not running cannot take a next item, since the insert is
            ' placed relative to the QAE's current main item.
            If Not .Qae.QaeState.IsRunning Then
                Debug.ExitMethod("QAE is not running")
                Return New BooleanResult(False, PlayoutStringResources.QaeInStandbyModeText)
            End If

            ' A running QAE with no main item yet has no anchor to insert after.
            If .Qae.QaeState.MainItemSequence.Reference <= 0 Then
                Debug.ExitMethod("QAE is running, but has no main item yet")
                Return New BooleanResult(False, PlayoutStringResources.QaeRunningHasNoMainItemYetText)
            End If

            ' The slot is created directly after the current main item, so the new item plays once
            ' that item finishes.
            Dim insertAfterSeq = .MyriadLog.GetInsertSequenceAfter(.Qae.QaeState.MainItemSequence, False, True)
            If insertAfterSeq.SequenceBase <= 0 Or insertAfterSeq.SequenceIndex <= 0 Then
                Debug.ExitMethod("insert position could not be created")
                Return New BooleanResult(False, PlayoutStringResources.InsertPositionCouldNotBeCreatedText)
            End If


            ' GetNewLogItemFromMediaId is reached through the concrete MyriadLog type, so the
            ' station's log is cast with DirectCast, which throws if the log is some other type.
            Dim newItem = DirectCast(.MyriadLog, MyriadLog).GetNewLogItemFromMediaId(mediaId)
            If newItem Is Nothing Then
                Debug.ExitMethod("log item could not be created for mediaId")
                Return New BooleanResult(False, PlayoutStringResources.LogItemCouldNotBeCreatedForMediaidText)
            End If

            ' Setting the sequence before WriteNewItem places the item at the slot made after the
            ' main item.
            newItem.ItemSequence = insertAfterSeq
            Dim success = .MyriadLog.WriteNewItem(newItem, True)

            Debug.ExitMethod($"result: {success.ToString}")
            Return New BooleanResult(success)
        End With
    End Function


    ''' <summary>
    ''' Sets the cart slot (stop, next-chain, pre-chain) for a given item. (current main item is always main item)
    ''' </summary>
    <HttpPost()>
    <Authorize()>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Async Function SetItemChainType(stationId As Integer, logReference As Integer, chainType As LogItemChainTypeEnum) As Task(Of BooleanResult)
        Debug.EnterMethod($"stationId: {stationId}, logReference: {logReference.ToString}, chainType: {chainType.ToString}")
        SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf(SetItemChainType))

        ' Same -1 sentinel handling as the read and insert actions.
        If stationId = -1 Then stationId = My.Application.GetFirstActiveStationId()

        Dim log = My.Application.MyriadDatabase.GetSharedPlayoutLog(stationId, True)
        If log Is Nothing Then
            Debug.ExitMethod(PlayoutStringResources.StationLogNotFoundText)
            Return New BooleanResult(False, PlayoutStringResources.StationLogNotFoundText)
        End If

        With log
            ' The caller passes a log reference, which is turned into the item's sequence; a
            ' SequenceBase of 0 signals that no item has that reference.
            Dim logItemSeq = .ReadItemSequence(logReference)
            If logItemSeq.SequenceBase = 0 Then
                Debug.ExitMethod("item not found")
                Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.ItemNotFoundText)
            End If

            ' The chain change is awaited, and its Boolean outcome becomes the result without
            ' further checks.
            Dim result = Await .SetItemChainTypeAsync(logItemSeq, chainType, True)
            Debug.ExitMethod($"result: {result.ToString}")
            Return New BooleanResult(result)

        End With

    End Function

End Class
End Namespace
