' These methods let remote SignalR callers finish or cancel a smart transfer on the station's
' audio engine, and read or change items in the station's log. Each one is a thin guarded wrapper
' that runs the same checks in order: authentication, an open database, a selected station, then
' the station's engine or log. At the first missing piece it returns a failed result with a
' localised message instead of throwing. Only when every check passes does it await the matching
' async call and wrap its outcome. The engine calls and log edits record a metrics event first,
' but the two read methods do not.
Imports GaldeLio.Common6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR

Namespace Connections.SignalR
    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager

#Region "QNXT Audio Engine (QAE)"

        ''' <summary>
        ''' QaeCompleteSmartTransfer
        ''' </summary>
        ''' <returns></returns>
        Public Async Function QaeCompleteSmartTransfer() As Task(Of BooleanResult) Implements IPlayoutManager.QaeCompleteSmartTransfer
            ' The event is tracked before the authentication check, so rejected and failed calls
            ' are counted as well.
            MetricsWatcher.TrackEvent("QaeCompleteSmartTransfer")
            If (Not IsAuthenticated()) Then
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            ' The null-conditional operator means a missing application object is reported the
            ' same way as a closed database.
            If (My.Application?.MyriadDatabase Is Nothing) Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If
            ' The station is looked up again on every call rather than cached, so these methods
            ' always act on whichever station is selected at that moment.
            Dim stationInfo As ActiveStationInfo = GetSelectedStation()
            If (stationInfo Is Nothing) Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
            End If
            Dim qae As QnxtAudioEngine = stationInfo.Qae
            ' A null engine and an engine whose QaeState is null are both rejected with the same
            ' no-engine message.
            If (qae?.QaeState Is Nothing) Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoQaeText)
            End If
            ' The engine's Boolean is passed back unchanged with no message, so a False here
            ' carries no explanation, unlike the earlier failure returns.
            Dim result As Boolean = Await qae.CompleteSmartTransferAsync()
            Return New BooleanResult(result)
        End Function

        ''' <summary>
        ''' QaeCancelSmartTransfer
        ''' </summary>
        ''' <returns></returns>
        Public Async Function QaeCancelSmartTransfer() As Task(Of BooleanResult) Implements IPlayoutManager.QaeCancelSmartTransfer
            ' The checks are identical to those in QaeCompleteSmartTransfer; only the tracked
            ' event name and the engine call differ.
            MetricsWatcher.TrackEvent("QaeCancelSmartTransfer")
            If (Not IsAuthenticated()) Then
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            If (My.Application?.MyriadDatabase Is Nothing) Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If
            Dim stationInfo As ActiveStationInfo = GetSelectedStation()
            If (stationInfo Is Nothing) Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
            End If
            Dim qae As QnxtAudioEngine = stationInfo.Qae
            If (qae?.QaeState Is Nothing) Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoQaeText)
            End If
            ' As with completion, the engine's own Boolean is the whole result.
            Dim result As Boolean = Await qae.CancelSmartTransferAsync()
            Return New BooleanResult(result)
        End Function

#End Region

#Region "Myriad Log"

        ''' <summary>
        ''' LogReadDisplayItems
        ''' </summary>
        ''' <param name="startSequence"></param>
        ''' <param name="endSequence"></param>
        ''' <returns></returns>
        Public Async Function LogReadDisplayItems(startSequence As LogItemSequence, endSequence As LogItemSequence) As Task(Of ObjectResult(Of ILog.ReadDisplayItemsResult)) Implements IPlayoutManager.LogReadDisplayItems
            ' Neither read method records a metrics event, so log reads do not appear in the
            ' tracked events.
            If (Not IsAuthenticated()) Then
                Return New ObjectResult(Of ILog.ReadDisplayItemsResult)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            If (My.Application?.MyriadDatabase Is Nothing) Then
                Return New ObjectResult(Of ILog.ReadDisplayItemsResult)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If
            Dim stationInfo As ActiveStationInfo = GetSelectedStation()
            If (stationInfo Is Nothing) Then
                Return New ObjectResult(Of ILog.ReadDisplayItemsResult)(Nothing, My.Resources.DatabaseResources.StationNotOpenText)
            End If
            ' The log belongs to the selected station; when it is Nothing, the station has no log
            ' open and the read is refused.
            Dim log As ILog = stationInfo.MyriadLog
            If (log Is Nothing) Then
                Return New ObjectResult(Of ILog.ReadDisplayItemsResult)(Nothing, My.Resources.PlayoutStringResources.NoLogOpenText)
            End If
            ' The third and fourth arguments are fixed at Nothing and True, so remote callers can
            ' only choose the sequence range.
            Dim result As ILog.ReadDisplayItemsResult = Await log.ReadDisplayItemsAsync(startSequence, endSequence, Nothing, True)
            ' On the failure paths above, the payload is Nothing and a message is set; here the
            ' log's result is wrapped without a message.
            Return New ObjectResult(Of ILog.ReadDisplayItemsResult)(result)
        End Function

        ''' <summary>
        ''' LogReadDisplayItemsForHours
        ''' </summary>
        ''' <param name="startSequenceBase"></param>
        ''' <param name="endSequenceBase"></param>
        ''' <param name="populateMissingSequences"></param>
        ''' <returns></returns>
        Public Async Function LogReadDisplayItemsForHours(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean) As Task(Of ObjectResult(Of LogItems)) Implements IPlayoutManager.LogReadDisplayItemsForHours
            ' Unlike LogReadDisplayItems, this read takes plain integer sequence bases rather than
            ' LogItemSequence values.
            If (Not IsAuthenticated()) Then
                Return New ObjectResult(Of LogItems)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            If (My.Application?.MyriadDatabase Is Nothing) Then
                Return New ObjectResult(Of LogItems)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If
            Dim stationInfo As ActiveStationInfo = GetSelectedStation()
            If (stationInfo Is Nothing) Then
                Return New ObjectResult(Of LogItems)(Nothing, My.Resources.DatabaseResources.StationNotOpenText)
            End If
            Dim log As ILog = stationInfo.MyriadLog
            If (log Is Nothing) Then
                Return New ObjectResult(Of LogItems)(Nothing, My.Resources.PlayoutStringResources.NoLogOpenText)
            End If
            ' populateMissingSequences is forwarded as given, the info flags are fixed to
            ' ReadDisplayItemsInfoEnum.None, and whatever the log returns is copied into a new
            ' LogItems collection before it is sent back.
            Dim items As LogItems = New LogItems(Await log.ReadDisplayItemsForHoursAsync(startSequenceBase, endSequenceBase, populateMissingSequences, ReadDisplayItemsInfoEnum.None, Nothing, True))
            Return New ObjectResult(Of LogItems)(items)
        End Function

        ''' <summary>
        ''' LogSetItemChainType
        ''' </summary>
        ''' <param name="itemSequence"></param>
        ''' <param name="newChainType"></param>
        ''' <returns></returns>
        Public Async Function LogSetItemChainType(itemSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.LogSetItemChainType
            ' Log edits are tracked, unlike the reads above.
            MetricsWatcher.TrackEvent("LogSetItemChainType")
            If (Not IsAuthenticated()) Then
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            If (My.Application?.MyriadDatabase Is Nothing) Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If
            Dim stationInfo As ActiveStationInfo = GetSelectedStation()
            If (stationInfo Is Nothing) Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
            End If
            Dim log As ILog = stationInfo.MyriadLog
            If (log Is Nothing) Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoLogOpenText)
            End If
            ' The item's sequence and new chain type go straight to the log with a fixed True
            ' flag, and the log's Boolean becomes the result.
            Dim result As Boolean = Await log.SetItemChainTypeAsync(itemSequence, newChainType, True)
            Return New BooleanResult(result)
        End Function

        ''' <summary>
        ''' LogDeleteLogItem
        ''' </summary>
        ''' <param name="reference"></param>
        ''' <param name="softDelete"></param>
        ''' <param name="deleteVoiceLink"></param>
        ''' <returns></returns>
        Public Async Function LogDeleteLogItem(reference As Integer, softDelete As Boolean, deleteVoiceLink As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.LogDeleteLogItem
            ' The tracked event name ends in Async, so it differs from the method name; anything
            ' that queries metrics for deletions must use this exact string.
            MetricsWatcher.TrackEvent("LogDeleteLogItemAsync")
            If (Not IsAuthenticated()) Then
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            If (My.Application?.MyriadDatabase Is Nothing) Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If
            Dim stationInfo As ActiveStationInfo = GetSelectedStation()
            If (stationInfo Is Nothing) Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
            End If
            Dim log As ILog = stationInfo.MyriadLog
            If (log Is Nothing) Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoLogOpenText)
            End If
            ' The reference and the soft-delete choice go through the constructor, while the
            ' voice-link flag is set in the initializer, so DeleteVoiceLinkMediaItem always takes
            ' the caller's value.
            Dim deleteParams As DeleteLogItemParams = New DeleteLogItemParams(reference, softDelete) With {
                .DeleteVoiceLinkMediaItem = deleteVoiceLink
            }
            ' The delete runs with a fixed True flag, and its Boolean is returned without a
            ' message, as in the other edit methods.
            Dim result As Boolean = Await log.DeleteItemAsync(deleteParams, True)
            Return New BooleanResult(result)
        End Function

#End Region

    End Class

End Namespace
