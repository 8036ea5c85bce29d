Imports System.ComponentModel.Composition
Imports System.Data.SqlTypes
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs

Namespace Connections.SignalR
  Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

#Region "QAE Methods"

    '''-----------------------------------------------------------------------------
    ''' <summary>Request to cue a specific item index in the qae.</summary>
    ''' <param name="itemIndex">The index of the log to get.</param>
    ''' <returns>A <see cref="BooleanResult"/> object.</returns>
    '''-----------------------------------------------------------------------------
    Public Async Function QaeRequestCueItem(itemIndex As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.QaeRequestCueItem
      ' The event is tracked before authentication, so rejected calls are counted too.
      MetricsWatcher.TrackEvent("QaeRequestCueItem")
      'Make sure we have a valid authentication token.
      If IsAuthenticated() = False Then
        Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
      End If

      'Fail if there is no database open.
      If My.Application?.MyriadDatabase Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
      End If

      'Fail if the appropriate station is not loaded.
      Dim stationInfo As ActiveStationInfo = GetSelectedStation()
      If stationInfo Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
      End If

      'Fail if there is no log engine for this station.
      Dim qaeInstance = stationInfo.Qae
      ' An engine with no QaeState is rejected the same way as a missing engine.
      If qaeInstance?.QaeState Is Nothing Then
        Return New BooleanResult(False, PlayoutStringResources.NoQaeText)
      End If

      'Get the whether to cue the log.
      Dim cueResult = Await qaeInstance.RequestToCueItemAsync(itemIndex)
      ' Every cue result other than CueFailure counts as success, so partial or deferred cues
      ' report True.
      Return New BooleanResult(cueResult <> QaeBaseItem.CueResultEnum.CueFailure)
    End Function

    '''-----------------------------------------------------------------------------
    ''' <summary>Request to play a specific item index in the qae.</summary>
    ''' <remarks>Reasons to request to cue an item are as follows: 
    ''' LogScheduleRoll = 1,
    ''' SmartPauseFadeLevel = 30,
    ''' SmartFlashFadeLevel = 35,
    ''' SmartFadeFadeLevel = 40,
    ''' SmartHardstartFadeLevel = 50,</remarks>
    ''' <param name="itemIndex">The index of the log to get.</param>
    ''' <param name="reason">If the request to go is because of a user hitting the go button, thenthe user reason is passed. The log engine will determine the appropriate
    ''' reason based on the time of the hit.</param>
    ''' <returns>A <see cref="BooleanResult"/> object.</returns>
    '''-----------------------------------------------------------------------------
    Public Async Function QaeRequestPlayItem(itemIndex As Integer, reason As QnxtAudioEngine.QaeGoReasonEnum) As Task(Of BooleanResult) Implements IPlayoutManager.QaeRequestPlayItem
      MetricsWatcher.TrackEvent("QaeRequestPlayItem")
      'Make sure we have a valid authentication token.
      If IsAuthenticated() = False Then
        Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
      End If

      'Fail if there is no database open.
      If My.Application?.MyriadDatabase Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
      End If

      'Fail if the appropriate station is not loaded.
      Dim stationInfo As ActiveStationInfo = GetSelectedStation()
      If stationInfo Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
      End If

      'Fail if there is no log engine for this station.
      Dim qaeInstance = stationInfo.Qae
      If qaeInstance?.QaeState Is Nothing Then
        Return New BooleanResult(False, PlayoutStringResources.NoQaeText)
      End If

      Dim reasonForPlay = Await qaeInstance.RequestToPlayItemAsync(itemIndex, reason)

      'Get the whether to cue the log.
      Return New BooleanResult(reasonForPlay)
    End Function

    '''-----------------------------------------------------------------------------
    ''' <summary>Request to dump a specific item index in the qae.</summary>
    ''' <remarks></remarks>
    ''' <param name="itemIndex">The index of the log to get.</param>
    ''' <param name="dumpType">The dump type to use..</param>
    ''' <returns>A <see cref="BooleanResult"/> object.</returns>
    '''-----------------------------------------------------------------------------
    Public Async Function QaeDumpItem(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.QaeDumpItem
      MetricsWatcher.TrackEvent("QaeDumpItem")
      'Make sure we have a valid authentication token.
      If IsAuthenticated() = False Then
        Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
      End If

      'Fail if there is no database open.
      If My.Application?.MyriadDatabase Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
      End If

      'Fail if the appropriate station is not loaded.
      Dim stationInfo As ActiveStationInfo = GetSelectedStation()
      If stationInfo Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
      End If

      'Fail if there is no log engine for this station.
      Dim qaeInstance = stationInfo.Qae
      If qaeInstance?.QaeState Is Nothing Then
        Return New BooleanResult(False, PlayoutStringResources.NoQaeText)
      End If

      Dim reasonForDump = Await qaeInstance.DumpItemAsync(itemIndex, dumpType, True)

      Return New BooleanResult(reasonForDump)
    End Function

    ''' <summary>
    ''' Flips the chain type of the item at itemIndex in the active list and returns whether the
    ''' engine accepted the change.
    ''' </summary>
    Public Async Function QaeToggleItemChainType(itemIndex As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.QaeToggleItemChainType
      MetricsWatcher.TrackEvent("QaeToggleItemChainType")
      'Make sure we have a valid authentication token.
      If IsAuthenticated() = False Then
        Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
      End If

      'Fail if there is no database open.
      If My.Application?.MyriadDatabase Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
      End If

      'Fail if the appropriate station is not loaded.
      Dim stationInfo As ActiveStationInfo = GetSelectedStation()
      If stationInfo Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
      End If

      'Fail if there is no log engine for this station.
      Dim qaeInstance = stationInfo.Qae
      If qaeInstance?.QaeState Is Nothing Then
        Return New BooleanResult(False, PlayoutStringResources.NoQaeText)
      End If

      ' If ActiveItems is Nothing, theItem is Nothing and is still passed on to the toggle call.
      Dim theItem = qaeInstance.ActiveItems?.QaeItems(itemIndex)
      Dim toggleResult = Await qaeInstance.ToggleItemChainTypeAsync(theItem)

      Return New BooleanResult(toggleResult)
    End Function

    ''' <summary>
    ''' Hands on-air playback to another configured location. It fails unless this location is
    ''' running and holds on-air control, and the destination exists and supports smart transfer.
    ''' </summary>
    Public Async Function QaeStartSmartTransfer(destinationLocationId As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.QaeStartSmartTransfer
      MetricsWatcher.TrackEvent("QaeStartSmartTransfer")
      'Make sure we have a valid authentication token.
      If IsAuthenticated() = False Then
        Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
      End If

      'Fail if there is no database open.
      If My.Application?.MyriadDatabase Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)
      End If

      'Fail if the appropriate station is not loaded.
      Dim stationInfo As ActiveStationInfo = GetSelectedStation()
      If stationInfo Is Nothing Then
        Return New BooleanResult(False, DatabaseResources.StationNotOpenText)
      End If

      'Fail if there is no log engine for this station.
      Dim qaeInstance = stationInfo.Qae
      If qaeInstance?.QaeState Is Nothing Then
        Return New BooleanResult(False, PlayoutStringResources.NoQaeText)
      End If

      'Fail if the qae is not running.
      If qaeInstance.QaeState.IsRunning = False Then
        Return New BooleanResult(False, CommandResources.QaeLogPlaybackNotRunningText)
      End If

      'If we don't have on air control, then fail.
      If qaeInstance.OnAirControl.IsController = False Then
        Return New BooleanResult(False, CommandResources.QaeDoesNotHaveOnAirControlText)
      End If

      'If we have no destination, fail.
      Dim destinationLocation = Await My.Application.MyriadDatabase.ReadLocationInfoAsync(destinationLocationId, True)
      If destinationLocation Is Nothing Then
        Return New BooleanResult(False, CommandResources.QaeDestinationLocationNotFoundText)
      End If

      'If this location is not configured for a smart transfer, then fail.
      If destinationLocation.HasQaeSmartTransferMode = False Then
        Return New BooleanResult(False, CommandResources.QaeDestinationLocationNotConfiguredForSmartTransferText)
      End If

      Dim theActiveQae As QnxtAudioEngine = qaeInstance
      If theActiveQae.ActiveItems.ItemsCount() > 0 Then
        ' The first active item is treated as the one on air. This block is skipped entirely when
        ' no items are active, so the transfer is then requested without any time or chain type
        ' check.
        Dim theCurrentItem As QaeBaseItem = theActiveQae.ActiveItems.QaeItems.FirstOrDefault()
        'If there is not enough time remaining on this item, fail so that another call will get done to smart transfer.
        If theActiveQae.QaeState.MainItemTimeRemaining < TimeSpan.FromSeconds(10) Then
          If theCurrentItem Is Nothing = False Then
            If theCurrentItem.IsPaused = False Then
              Return New BooleanResult(False, PlayoutStringResources.ThereNotEnoughTimeLeftOnCurrentItemToStartTransferText)
            End If
          End If
        End If

        'If this item is an auto-start, change it to non-auto-start.
        If theCurrentItem?.LogItem IsNot Nothing Then
          If theCurrentItem.LogItem.ChainType = LogItemChainTypeEnum.ItemChainType_AutoStart Then
            ' This change is awaited before the transfer is requested. It is not undone if the
            ' transfer later fails, so the item stays Primary.
            Await qaeInstance.ChangeItemChainTypeAsync(theCurrentItem, LogItemChainTypeEnum.ItemChainType_Primary)
          End If
        End If
      End If

      ' Reached only after every guard above has passed. The result reports whether the transfer
      ' started, not whether it completed.
      Dim transferStarted = Await theActiveQae.RequestSmartTransferToLocationAsync(destinationLocation, True)
      Return New BooleanResult(transferStarted)
    End Function

#End Region

  End Class
End Namespace
