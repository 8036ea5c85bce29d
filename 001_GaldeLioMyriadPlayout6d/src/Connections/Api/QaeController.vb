' Exposes a station's audio engine (reached as station.Qae) over HTTP, with read endpoints for
' mode, current items and transfer status, and write endpoints for transfers, Go, item dumping,
' chain types and mode changes. Every action follows the same path: log entry, bump a per-action
' counter on the metrics watcher held by the static shared instance, resolve the active station,
' reject a missing station or missing Qae, and usually reject a Qae that is not running. It then
' delegates to the Qae and wraps the outcome in a result object that carries either the value or a
' resource message. Read actions accept an API key without write permission, while every
' state-changing action demands write permission.
Imports System.Web.Http
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics

Namespace Connections.Api
Public Class QaeController
    Inherits ApiController

    ''' <summary>
    ''' ASP.NET Web API builds a fresh controller for each request through the parameterless
    ''' constructor, so counters kept on those instances would be lost after one call. This single
    ''' static instance is built with True so that every request adds to the same watcher.
    ''' </summary>
    Private Shared ReadOnly SharedInstance As New QaeController(True)
    ''' <summary>
    ''' Only the instance constructed with isSharedInstance True sets this field, and per-request
    ''' instances leave it Nothing. That is why every action goes through
    ''' SharedInstance.SharedMetrics and never through its own field.
    ''' </summary>
    Friend SharedMetrics As ObjectWatcher

    ''' <summary>
    ''' Used by the framework for each request; it deliberately leaves SharedMetrics unset.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal isSharedInstance As Boolean)
        If isSharedInstance Then SharedMetrics = New ObjectWatcher(Me, True, True)
    End Sub

    ''' <summary>
    ''' Returns the Qae mode without requiring the engine to be running. When the station or Qae is
    ''' missing it still returns Inactive, but with a message attached, so callers must check the
    ''' message to tell a real Inactive mode from a failed lookup.
    ''' </summary>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Function GetMode(Optional stationId As Integer = -1) As EnumResult(Of DbCoreShared.QaeModeEnum)
        EnterMethod()
        ' NameOf only supplies the literal "RESTCount" as the counter name, so the field is not
        ' read here. The action name is the second key, which gives each endpoint its own count
        ' under the shared REST counter.
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(GetMode))

        ' The same lookup opens every action, and a Nothing result means no active station matched
        ' the given id, which ends the request with StationNotFoundText.
        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New EnumResult(Of DbCoreShared.QaeModeEnum)(DbCoreShared.QaeModeEnum.Inactive, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New EnumResult(Of DbCoreShared.QaeModeEnum)(DbCoreShared.QaeModeEnum.Inactive, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        ' Read straight from the current state, so this works in standby as well, unlike the item
        ' and Go endpoints below.
        Dim result = station.Qae.QaeState.Mode
        ExitMethod($"result: {result}")
        Return New EnumResult(Of DbCoreShared.QaeModeEnum)(result)
    End Function

    ''' <summary>
    ''' Returns the first active item or Nothing. A guard failure returns Nothing with a message,
    ''' while an empty item list returns Nothing without one.
    ''' </summary>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Function GetCurrentItem(Optional stationId As Integer = -1) As ObjectResult(Of QaeBaseItem)
        EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(GetCurrentItem))

        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New ObjectResult(Of QaeBaseItem)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New ObjectResult(Of QaeBaseItem)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        Dim qae = station.Qae
        ' Items are only reported while the engine runs, and in standby the caller gets
        ' QaeInStandbyModeText instead of a possibly stale list.
        If qae.QaeState.IsRunning = False Then
            ExitMethod("QAE is not running")
            Return New ObjectResult(Of QaeBaseItem)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.QaeInStandbyModeText)
        End If

        ' FirstOrDefault yields Nothing on an empty list, which still counts as a successful
        ' result and is logged as "found an item: False".
        Dim result = qae.ActiveItems.QaeItems.FirstOrDefault()
        ExitMethod("found an item: " & (result IsNot Nothing).ToString())
        Return New ObjectResult(Of QaeBaseItem)(result)
    End Function

    ''' <summary>
    ''' Same guards as GetCurrentItem, but it returns the whole active list wrapped in a new
    ''' QaeItems object rather than just its head.
    ''' </summary>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Function GetCurrentItems(Optional stationId As Integer = -1) As ObjectResult(Of QaeItems)
        EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(GetCurrentItems))

        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New ObjectResult(Of QaeItems)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New ObjectResult(Of QaeItems)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        Dim qae = station.Qae
        If qae.QaeState.IsRunning = False Then
            ExitMethod("QAE is not running")
            Return New ObjectResult(Of QaeItems)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.QaeInStandbyModeText)
        End If

        Dim result = New QaeItems(qae.ActiveItems.QaeItems, False)
        ExitMethod("found items: " & result.ItemsCount().ToString())
        Return New ObjectResult(Of QaeItems)(result)
    End Function

    ''' <summary>
    ''' Reports transfer status without a running check. Both guard failures report Idle plus a
    ''' message, so Idle alone does not prove the Qae exists.
    ''' </summary>
    <HttpGet>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=False)>
    Public Function GetTransferStatus(Optional stationId As Integer = -1) As EnumResult(Of QnxtAudioEngine.TransferStatusEnum)
        EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(GetTransferStatus))

        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New EnumResult(Of QnxtAudioEngine.TransferStatusEnum)(QnxtAudioEngine.TransferStatusEnum.Idle, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New EnumResult(Of QnxtAudioEngine.TransferStatusEnum)(QnxtAudioEngine.TransferStatusEnum.Idle, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        Dim qae As QnxtAudioEngine = station.Qae
        ExitMethod("Request transfer cancel result: " & qae.TransferStatus)
        Return New EnumResult(Of QnxtAudioEngine.TransferStatusEnum)(qae.TransferStatus)
    End Function

    ''' <summary>
    ''' The guards run in a fixed order: station, Qae, running, on-air control, destination lookup,
    ''' then smart-transfer configuration. The database read happens only after the cheap in-memory
    ''' checks pass, and the final boolean is whatever the Qae's transfer request returns.
    ''' </summary>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Async Function RequestTransfer(stationId As Integer, destinationLocationId As Integer) As Task(Of BooleanResult)
        EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(RequestTransfer))

        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        Dim qae As QnxtAudioEngine = station.Qae

        If qae.QaeState.IsRunning = False Then
            ExitMethod("QAE is not running")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.QaeInStandbyModeText)
        End If

        ' A transfer can only be started by the engine that currently holds on-air control, and
        ' any other engine gets QaeDoesNotHaveOnAirControlText.
        If qae.OnAirControl.IsController = False Then
            ExitMethod("failed, Does not have OnAir Control")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.CommandResources.QaeDoesNotHaveOnAirControlText)
        End If

        ' Loads the destination location from the database by id, and a Nothing result is treated
        ' as an unknown location.
        Dim destinationLocation As LocationInfo = Await My.Application.MyriadDatabase.ReadLocationInfoAsync(destinationLocationId, True)
        If destinationLocation Is Nothing Then
            ExitMethod("failed, Destination Location not found")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.CommandResources.QaeDestinationLocationNotFoundText)
        End If

        ' An existing location is still refused unless it is marked for smart transfer.
        If destinationLocation.HasQaeSmartTransferMode = False Then
            ExitMethod("failed, Destination Location is not configured for Smart Transfer")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.CommandResources.QaeDestinationLocationNotConfiguredForSmartTransferText)
        End If

        Dim result As Boolean = Await qae.RequestSmartTransferToLocationAsync(destinationLocation, True)
        ExitMethod("Request start result: " & result)
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Unlike RequestTransfer, cancelling checks neither the running state nor on-air control. It
    ''' is attempted whenever the station has a Qae.
    ''' </summary>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Async Function CancelTransfer(stationId As Integer) As Task(Of BooleanResult)
        EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(CancelTransfer))

        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        ' The boolean returned by the Qae is passed back to the caller unchanged.
        Dim result As Boolean = Await station.Qae.CancelSmartTransferAsync()
        ExitMethod("Request transfer cancel result: " & result)
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Triggers the engine's Go action, tagged with the ApiRequest reason so the Qae can tell API
    ''' presses from other sources.
    ''' </summary>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Async Function Go(Optional stationId As Integer = -1) As Task(Of BooleanResult)
        EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(Go))

        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        Dim qae As QnxtAudioEngine = station.Qae
        If qae.QaeState.IsRunning = False Then
            ExitMethod("QAE is not running")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.QaeInStandbyModeText)
        End If

        ' ConfigureAwait(False) lets the continuation run off the request context. The code after
        ' it only logs and builds the result, so nothing after it depends on that context.
        Dim result As Boolean = Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.ApiRequest).ConfigureAwait(False)
        ExitMethod($"result: {result.ToString()}")
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Mapped to HTTP DELETE, it removes or dumps the item at itemIndex in the active list in the
    ''' way dumpType selects. The index must fall within the current list before the Qae is called.
    ''' </summary>
    <HttpDelete>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Async Function DumpItem(stationId As Integer, itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) As Task(Of BooleanResult)
        EnterMethod()
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(DumpItem))

        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        Dim qae As QnxtAudioEngine = station.Qae
        If qae.QaeState.IsRunning = False Then
            ExitMethod("QAE is not running")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.QaeInStandbyModeText)
        End If

        ' The upper bound is ItemsCount() minus one. For example, with 3 active items the bounds
        ' are 0 and 2, and with an empty list the upper bound is -1, which sits below the lower
        ' bound of 0.
        If IsInRange(itemIndex, 0, qae.ActiveItems.ItemsCount() - 1) = False Then
            ExitMethod("itemIndex is not valid")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ItemindexNotValidText)
        End If

        ' The result of DumpItemAsync is returned to the caller as is.
        Dim result As Boolean = Await qae.DumpItemAsync(itemIndex, dumpType, True).ConfigureAwait(False)
        ExitMethod("result: assumed Ok")
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Flips the chain type of the item at itemIndex. Unlike SetItemChainType it does not check the
    ''' slot for Nothing or for HasChainType before delegating, and leaves that to
    ''' ToggleItemChainTypeAsync.
    ''' </summary>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Async Function ToggleItemChainType(stationId As Integer, itemIndex As Integer) As Task(Of BooleanResult)
        EnterMethod($"itemIndex: {itemIndex.ToString()}")
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(ToggleItemChainType))

        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        Dim qae As QnxtAudioEngine = station.Qae
        If qae.QaeState.IsRunning = False Then
            ExitMethod("QAE is not running")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.QaeInStandbyModeText)
        End If

        If IsInRange(itemIndex, 0, qae.ActiveItems.ItemsCount() - 1) = False Then
            ExitMethod("itemIndex is not valid")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ItemindexNotValidText)
        End If

        ' The index was checked against ItemsCount() of this same ActiveItems list just above.
        Dim item = qae.ActiveItems.QaeItems(itemIndex)

        Dim result As Boolean = Await qae.ToggleItemChainTypeAsync(item).ConfigureAwait(False)
        ExitMethod("result: assumed Ok")
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Sets an explicit chain type. After the shared guards and the index range check, it also
    ''' requires a non-empty slot and an item that supports chain types.
    ''' </summary>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Async Function SetItemChainType(stationId As Integer, itemIndex As Integer, chainType As LogItemChainTypeEnum) As Task(Of BooleanResult)
        EnterMethod($"itemIndex: {itemIndex.ToString()}")
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(SetItemChainType))

        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        Dim qae As QnxtAudioEngine = station.Qae
        If qae.QaeState.IsRunning = False Then
            ExitMethod("QAE is not running")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.QaeInStandbyModeText)
        End If

        If IsInRange(itemIndex, 0, qae.ActiveItems.ItemsCount() - 1) = False Then
            ExitMethod("itemIndex is not valid")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ItemindexNotValidText)
        End If

        Dim item = qae.ActiveItems.QaeItems(itemIndex)
        ' An index inside the range can still refer to an empty slot, which is reported separately
        ' from an out-of-range index.
        If item Is Nothing Then
            ExitMethod("item not found in QAE")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ItemindexDidNotReferToValidItemText)
        End If

        ' Items without a chain type are refused here, so ChangeItemChainTypeAsync only ever
        ' receives items that report HasChainType.
        If item.HasChainType = False Then
            ExitMethod("failed, not an item that can have the chain type changed")
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SpecifiedItemsChainTypeCannotBeChangedText)
        End If

        Dim result As Boolean = Await qae.ChangeItemChainTypeAsync(item, chainType).ConfigureAwait(False)
        ExitMethod("result: assumed Ok")
        Return New BooleanResult(result)
    End Function

    ''' <summary>
    ''' Changes the engine mode and, unlike the item endpoints, has no running check, so it is
    ''' accepted while the Qae is in standby.
    ''' </summary>
    <HttpPost>
    <Authorize>
    <AuthorizeByApiKey(NeedsWritePermission:=True)>
    Public Async Function ChangeMode(stationId As Integer, newMode As DbCoreShared.QaeModeEnum) As Task(Of BooleanResult)
        EnterMethod($"newMode: {newMode.ToString()}")
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(ChangeMode))
        ' A second counter is keyed by the target mode. For example, a request with newMode
        ' Inactive increments both "ChangeMode" and "ChangeMode.Inactive" under RESTCount.
        SharedInstance.SharedMetrics.IncrementCounterValue(NameOf(SharedMetrics.RESTCount), NameOf(ChangeMode) & "." & newMode.ToString())

        Dim station = Commands.Processor.GetActiveStation(stationId)
        If station Is Nothing Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
        End If

        If station.Qae Is Nothing Then
            ExitMethod(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
            Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveQaeText)
        End If

        Dim qae As QnxtAudioEngine = station.Qae
        ' The sequence to hand over depends on the current mode. In any mode other than Inactive
        ' the main item sequence in QaeState is used, and when the mode is Inactive the last
        ' highlighted log item sequence is used instead.
        Dim logItem As LogItemSequence = If(qae.QaeState.Mode <> DbCoreShared.QaeModeEnum.Inactive,
                                            qae.QaeState.MainItemSequence, qae.LastHighlightedLogItemSequence)
        ' Api is passed as the change reason so the Qae can tell this request apart from other
        ' triggers, and the boolean it returns is passed back unchanged.
        Dim result As Boolean = Await qae.ChangeModeAsync(logItem, newMode, IQae.ChangeModeReasonEnum.Api, True, False, True).ConfigureAwait(False)
        ExitMethod($"result: {result.ToString()}")
        Return New BooleanResult(result)
    End Function

End Class
End Namespace
