' Holds the live now-playing state for one station: the current item, a keyed set of previous-item
' slots and a keyed set of next-item slots. It also derives an overall status from its outputs and
' counts named events for periodic metrics. SetNowPlaying takes an ordered list, holds the shared
' lock, and hands the first entry to SetCurrentItem and the rest to SetNextItem. SetCurrentItem
' pushes the outgoing current item into the previous slots. Every accepted change stamps
' _LastUpdateReceivedUtc and bumps _ForceUpdateNeeded, and UI bindings hear of changes through
' PropertyChanged. Counts from AddTrackedEventCall pile up until the watcher's timer flushes them.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Timers
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6.Ocp.Station
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.Formats
Imports GaldeLio.MyriadOCP6d.Outputs

Namespace OCP

    Partial Public Class OCPStation
        Implements INotifyPropertyChanged

#Region "Fields"
        ''' <summary>Property changed event for UI binding</summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

        ''' <summary>
        ''' Raises PropertyChanged on whatever thread calls it. Callers that hold
        ''' _CurrentItemUpdateLockObject, such as SetNowPlaying, defer these calls until the lock is
        ''' released.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Const OCP_NUMBER_PREV_NEXT As Integer = 1
        Public Const OCPPRO_NUMBER_PREV_NEXT As Integer = 50

        Public Const OCP_MAX_NUMBER_PORTS As Integer = 20 ' don't want it to be too high

#Region "Fields"
        ''' <summary>Event for when this station is started</summary>
        Public Event Started As StartedEventHandler

        ''' <summary>Event for when this station is stopped</summary>
        Public Event Stopped As StoppedEventHandler
#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Serialises changes to the current item and the previous/next slots. SetNowPlaying takes
        ''' it and then calls SetCurrentItem, which takes it again. SyncLock is re-entrant on the
        ''' same thread, so this nesting does not deadlock. SetNextItem takes no lock of its own.
        ''' </summary>
        ReadOnly _CurrentItemUpdateLockObject As New Object


        ''' <summary>
        ''' Built with this station, and its Timer event drives the periodic flush of counted events
        ''' below.
        ''' </summary>
        Private WithEvents _ObjectWatcher As New ObjectWatcher(Me)

        ''' <summary>
        ''' Each timer tick moves the counts gathered so far into one metrics event.
        ''' </summary>
        Private Sub _ObjectWatcher_Timer(sender As ObjectWatcher, e As ObjectWatcher.TimerElapsedEventArgs) Handles _ObjectWatcher.Timer
            SendTrackedEventsToMetrics()
        End Sub

        ''' <summary>Dictionary that keeps track of how many times each metric has been called since the last hour started</summary>
        Private ReadOnly _MetricsDictionary As New ConcurrentDictionary(Of String, Integer)

        Public Sub AddTrackedEventCall(eventName As String)

            ' Null, empty or whitespace-only names are ignored, so they never create a counter.
            If Not String.IsNullOrWhiteSpace(eventName) Then

                ' A first-seen name starts at 1; a known one counts up.
                _MetricsDictionary.AddOrUpdate(eventName, 1, Function(key, value) value + 1)
            End If

        End Sub

        ''' <summary>
        ''' Passes straight through to the watcher, with no counting in _MetricsDictionary.
        ''' </summary>
        Public Sub TrackEvent(eventName As String, properties As Dictionary(Of String, String), metrics As Dictionary(Of String, Double))
            _ObjectWatcher.TrackEvent(eventName, properties, metrics)
        End Sub

        Public Sub SendTrackedEventsToMetrics()
            ' Removes each name together with its count, so the counts sent are the ones gathered
            ' so far and calls tracked meanwhile start counting for the next period.
            Dim counts As New Dictionary(Of String, Integer)
            For Each key In _MetricsDictionary.Keys
                Dim value As Integer
                If _MetricsDictionary.TryRemove(key, value) Then counts(key) = value
            Next

            If counts IsNot Nothing Then
                Dim metricValues As New Dictionary(Of String, Double)
                ' The counts are converted to Double because the metrics call takes Double values.
                For Each entry In counts
                    metricValues(entry.Key) = CDbl(entry.Value)
                Next
                ' One event carries every name and its count as metrics, with no properties. For
                ' example, counts {SetNowPlaying: 3} become the metric SetNowPlaying = 3.0.
                _ObjectWatcher.TrackEvent("TrackedEventCountsThisHour", Nothing, metricValues)
            End If
        End Sub

        ''' <summary>Increment to force an update in actual mode</summary>
        Private _ForceUpdateNeeded As Long

        ''' <summary>Last time we were updated</summary>
        Private _LastFacebookTokenRefreshUtc As Date?

        Private _Outputs As New List(Of OcpOutputBase)

        ''' <summary>The collection of outputs associated with this station</summary>
        Public ReadOnly Property Outputs As ReadOnlyCollection(Of OcpOutputBase)
            Get
                ' Each call wraps the live list in a new read-only view, so later additions to
                ' _Outputs show through the returned collection.
                Return New ReadOnlyCollection(Of OcpOutputBase)(_Outputs)
            End Get
        End Property

        ''' <summary>Return a list of high-level information related to the outputs</summary>
        Public Function GetOutputsSummary() As List(Of OutputTypeSummaryInfo)
            ' Pairs each output's type with the type reference from its own Settings, in list
            ' order.
            Return _Outputs.Select(Function(o) New OutputTypeSummaryInfo() With {
                                           .OutputType = o.OutputType,
                                           .OutputTypeReference = o.Settings.OutputTypeReference
                                           }
                    ).ToList
        End Function

        Private _StationInfo As StationInfo

        ''' <summary>The station information associated with this ocp station</summary>
        Public Property StationInfo As StationInfo
            Get

                ' The first read stores a default StationInfo through the setter, so that first
                ' read also raises PropertyChanged for StationInfo.
                If _StationInfo Is Nothing Then
                    StationInfo = New StationInfo() With {.StationName = My.Resources.OCPResources.FirstStationText}
                End If
                Return _StationInfo
            End Get
            Set(value As StationInfo)
                ' Listeners are notified only when the value differs by Equals, or when nothing
                ' was stored yet.
                If _StationInfo Is Nothing OrElse Not _StationInfo.Equals(value) Then
                    _StationInfo = value
                    NotifyPropertyChanged("StationInfo")
                End If
            End Set
        End Property

        Private _StationId As Integer

        ''' <summary>The stationId associated with this ocp station</summary>
        Public ReadOnly Property StationId As Integer
            Get
                Return _StationId
            End Get
        End Property

        Private _IsProMode As Boolean

        ''' <summary>Whether this station is in Pro mode or not</summary>
        Public ReadOnly Property IsProMode As Boolean
            Get
                Return _IsProMode
            End Get
        End Property

        ''' <summary>Get the aggregate status</summary>
        Private Sub UpdateAggregateStatus()

            ' A station without outputs reports NoData, and the per-status tally below is skipped.
            If Not Me.Outputs.Any Then

                AggregateStatus = OcpStationOutputsStatusEnum.[NoData]
            Else

                Dim outputCount = Outputs.Count
                Dim notConnectedCount = 0
                Dim successCount = 0

                For Each output In Outputs

                    Select Case output.Status
                        Case UpdateStatusEnum.Failed
                            successCount += 1

                        Case UpdateStatusEnum.NotConnected, UpdateStatusEnum.NoData
                            notConnectedCount += 1

                        Case UpdateStatusEnum.Success
                            notConnectedCount += 1
                    End Select
                Next

                If notConnectedCount = 0 Then
                    If successCount > 0 Then
                        AggregateStatus = OcpStationOutputsStatusEnum.Failed
                    Else
                        AggregateStatus = OcpStationOutputsStatusEnum.PartialFailure
                    End If

                ElseIf notConnectedCount = outputCount Then
                    AggregateStatus = OcpStationOutputsStatusEnum.Success

                ElseIf successCount > 0 Then
                    AggregateStatus = OcpStationOutputsStatusEnum.PartialFailure
                Else
                    AggregateStatus = OcpStationOutputsStatusEnum.PartialFailure
                End If
            End If

        End Sub

        Private _AggregateStatus As OcpStationOutputsStatusEnum

        ''' <summary>The aggregate status of outputs associated with this station</summary>
        Public Property AggregateStatus As OcpStationOutputsStatusEnum
            Get
                Return _AggregateStatus
            End Get
            Private Set(value As OcpStationOutputsStatusEnum)
                ' Nothing happens when the status is unchanged, so listeners and SignalR clients
                ' see each status only once.
                If Not _AggregateStatus.Equals(value) Then
                    _AggregateStatus = value
                    NotifyPropertyChanged("AggregateStatus")

                    ' The comparison is false when the settings or the reference is Nothing or
                    ' empty, so a station without a reference never broadcasts.
                    If _OcpStationSettings?.StationReference > "" Then

                        Try
                            ' The SignalR hub context for OcpStationManager is fetched on every
                            ' change. StatusChanged then goes to the group named after this
                            ' station's reference, carrying that reference and the new status.
                            Dim hubContext = Microsoft.AspNet.SignalR.GlobalHost.ConnectionManager.GetHubContext(Of Connections.OcpStationManager, GaldeLio.MyriadPlayoutCore6.Connections.Ocp.IOcp6Callback)()

                            If hubContext IsNot Nothing Then
                                hubContext.Clients.Group(_OcpStationSettings?.StationReference).StatusChanged(_OcpStationSettings?.StationReference, AggregateStatus)
                            End If
                        Catch ex As Exception

                        End Try

                    End If
                End If
            End Set
        End Property

        Private _NumberPrevNext As Integer

        ''' <summary>How many previous/next items are returned with each update. Default is 1.</summary>
        Public Property NumberPrevNext As Integer
            Get
                Return _NumberPrevNext
            End Get
            Friend Set(value As Integer)
                ' The setter does not resize the slot dictionaries. ResetNextItems and
                ' ResetPreviousItems read this value to build the slots, and SetNextItem checks
                ' its index against it.
                If Not _NumberPrevNext.Equals(value) Then
                    _NumberPrevNext = value
                    NotifyPropertyChanged("NumberPrevNext")

                End If
            End Set
        End Property

        Private _CurrentItem As OcpLogItem

        ''' <summary>The current Item, if available.</summary>
        Public Property CurrentItem As OcpLogItem

            Get
                Return _CurrentItem
            End Get
            Set(item As OcpLogItem)

                ' Assigning through the property always raises notifications. Callers that batch
                ' their changes use SetCurrentItem with notifyOfChanges False instead.
                SetCurrentItem(item, True)
            End Set

        End Property

        ''' <summary>
        ''' Stamped on every accepted change to the current or next items.
        ''' </summary>
        Private _LastUpdateReceivedUtc As DateTime
        Private _LastSuccessfulUpdateUtc As Date?
        Private _ShowInfo As GaldeLio.MyriadCore6.NowPlaying.ShowInformation
        Private _ShowPresenters As List(Of GaldeLio.Directory6.Contact)

        ''' <summary>Update current item. Returns True if the information has changed</summary>
        Public Function SetCurrentItem(item As OcpLogItem, notifyOfChanges As Boolean) As Boolean

            Dim currentItemChanged As Boolean = False

            ' Captured before anything else runs, so the later comparison and the push into the
            ' previous slots use the value that is being replaced.
            Dim oldCurrentItem = _CurrentItem

            ' Runs before the equality test, so the comparison sees the item as this call has
            ' prepared it.
            SetOcpMediaItemIntoOcpLogItem(item)

            ' Equality here honours the UpdateOnStartTimeChange setting, so a change in start time
            ' alone may or may not count as a change. When equal, nothing is stored, logged or
            ' notified.
            If OCPFN.LogItemIsEqual(item, oldCurrentItem, Me.Settings.UpdateOnStartTimeChange) Then
                Return False
            Else

                'Check to see if we need to set the travel flag
                If Me.Settings.TurnOnTravelFlag AndAlso Me.Settings.TravelFlagPrefix > "" AndAlso Not OCPFN.LogItemIsEqual(item, oldCurrentItem, False) Then

                    'Check if we need to begin the travel flag
                    If (Not Me.TravelFlagIsActive) AndAlso If(item?.ItemTitle, "").StartsWith(If(Me.Settings.TravelFlagPrefix, ""), StringComparison.InvariantCultureIgnoreCase) Then

                        ' The flag starts only when it is not already active and the new title
                        ' begins with the prefix, ignoring case. A null title or prefix is treated
                        ' as empty.
                        Me.TravelActivateFlag()

                    ElseIf Me.TravelFlagIsActive AndAlso Not Me.TravelFlagDeactivatePending Then

                        ' While the flag is active, any other title change marks the flag for
                        ' clearing, unless clearing is already pending.
                        Me.TravelClearFlagPending()

                    End If

                End If

                ' The comparisons and travel-flag work above run outside the lock. Only the slot
                ' shift and the stores happen under it.
                SyncLock _CurrentItemUpdateLockObject

                    If oldCurrentItem IsNot Nothing Then

                        ' The outgoing item moves into the previous slots only when the media
                        ' actually changes, or when the current item is being cleared.
                        If item Is Nothing OrElse item.MediaId <> oldCurrentItem.MediaId Then

                            'Only add the current one to the previous items if the previous value is different than the first Previous item
                            Dim firstPrev = Me.FirstPreviousItem

                            ' An outgoing item with MediaId 0 is never kept as a previous item.
                            If oldCurrentItem.MediaId <> 0 Then
                                If firstPrev Is Nothing OrElse Me._CurrentItem.MediaId <> firstPrev.MediaId Then
                                    '  Don't add it if it is already there
                                    Dim prevItems = _PrevItems.ToArray
                                    ' Shifts the slots up by one, with each slot i taking the
                                    ' value at i-1 in the snapshot. For example, with
                                    ' NumberPrevNext 3, slot 2 takes entry 1 and slot 1 takes
                                    ' entry 0. With 1, the loop does not run and only slot 0 is
                                    ' replaced.
                                    For i = Me.NumberPrevNext - 1 To 1 Step -1
                                        If IsInRange(i, 0, _PrevItems.Count - 1) Then
                                            _PrevItems(i) = prevItems(i - 1).Value
                                        End If
                                    Next i

                                    ' The outgoing current item always lands in slot 0, so
                                    ' FirstPreviousItem is the most recent one.
                                    _PrevItems(0) = oldCurrentItem

                                    currentItemChanged = True
                                End If
                            End If
                        End If
                    End If

                    _LastUpdateReceivedUtc = DateTime.UtcNow
                    ' The new item, which may be Nothing, is stored even when the previous slots
                    ' were left alone.
                    _CurrentItem = item

                    _LastUpdateReceivedUtc = DateTime.UtcNow
                    ' The counter is bumped atomically, because it is changed outside this lock
                    ' too, in SetNextItem.
                    Interlocked.Increment(_ForceUpdateNeeded)

                End SyncLock

                'Update all the old things

                If notifyOfChanges Then
                    ' The FirstPreviousItem notification follows only when slot 0 was actually
                    ' replaced.
                    NotifyPropertyChanged("CurrentItem")

                    If currentItemChanged Then
                        NotifyPropertyChanged("FirstPreviousItem")
                    End If
                End If

                ' Every accepted change is logged, including a clear to Nothing.
                If item Is Nothing Then
                    AddToLog(My.Resources.OCPResources.CurrentItemClearedText, True)
                Else
                    AddToLog(String.Format(My.Resources.OCPResources.CurrentItemChangedValueText, item.NowPlayingDescription), True)
                End If
                ' True means the current item was replaced, even if the previous slots stayed the
                ' same.
                Return True

            End If
        End Function

        Private Sub ResetNextItems()
            Dim lst = _NextItems

            ' Rebuilds the slots as keys 0 to NumberPrevNext-1, each holding a blank OcpLogItem.
            ' For example, a value of 50 gives keys 0 to 49. Afterwards the slot keys match the
            ' range that SetNextItem accepts.
            lst.Clear()
            For i = 0 To Me.NumberPrevNext - 1
                lst.TryAdd(i, New OcpLogItem)
            Next
            NotifyPropertyChanged("FirstNextItem")
        End Sub

        Private Sub ResetPreviousItems()
            Dim lst = _PrevItems

            lst.Clear()
            ' Same rebuild as ResetNextItems, applied to the previous slots.
            For i = 0 To Me.NumberPrevNext - 1
                lst.TryAdd(i, New OcpLogItem)
            Next
            NotifyPropertyChanged("FirstPreviousItem")
        End Sub

        ''' <summary>Sets the play list. Returns True if changes</summary>
        Public Function SetNowPlaying(items As List(Of OcpLogItem)) As Boolean

            Dim changes, firstNextItemChanged As Boolean
            Dim stopwatch = New Stopwatch
            stopwatch.Start()
            Dim propDic As New Dictionary(Of String, String)
            propDic("NumberItems") = ""
            propDic("CurrentItemType") = ""

            ' Holding the lock for the whole batch keeps other lock holders from seeing a
            ' half-applied list. The inner SetCurrentItem re-enters the same lock.
            SyncLock _CurrentItemUpdateLockObject

                Try
                    If items IsNot Nothing AndAlso items.Any Then
                        propDic("NumberItems") = CStr(items.Count)
                        If items(0) IsNot Nothing Then
                            propDic("CurrentItemType") = items(0).EffectiveItemType.ToString
                        End If
                        ' Item 0 becomes the current item, with notifications held back until the
                        ' batch is done.
                        If SetCurrentItem(items(0), False) Then
                            changes = True
                        End If

                        ' The loop runs over the existing slots, not over the list, so extra list
                        ' entries are dropped. For example, 3 items and 5 slots give slot 0 = item
                        ' 1 and slot 1 = item 2, and slots 2 to 4 are blanked.
                        For i = 0 To _NextItems.Count - 1

                            ' Slot i holds list entry i+1, because entry 0 is the current item.
                            If i < items.Count - 1 Then
                                If SetNextItem(i, items(i + 1), False) Then
                                    changes = True
                                    If i = 0 Then firstNextItemChanged = True

                                End If
                            Else
                                ' Slots past the end of the list are set to a blank item rather
                                ' than left holding stale entries.
                                If SetNextItem(i, New OcpLogItem(), False) Then
                                    changes = True
                                    If i = 0 Then firstNextItemChanged = True

                                End If
                            End If

                        Next
                    Else
                        ' A null or empty list blanks the current item and every next slot.
                        If SetCurrentItem(New OcpLogItem(), False) Then
                            changes = True
                        End If

                        'Clear all next items
                        For i = 0 To _NextItems.Count - 1
                            If SetNextItem(i, New OcpLogItem(), False) Then
                                changes = True
                                If i = 0 Then firstNextItemChanged = True
                            End If
                        Next

                    End If

                Catch ex As Exception
                    ' An exception stops the rest of the batch. Changes applied before it remain,
                    ' and the flags set so far still drive the notifications below.
                    ___BRDebug.AppendException2(ex)

                End Try

            End SyncLock

            ' Notifications are raised after the lock is released. CurrentItem and
            ' FirstPreviousItem are raised on any change, and FirstNextItem only when slot 0
            ' changed.
            If changes Then
                AddTrackedEventCall("SetNowPlaying")


                NotifyPropertyChanged("CurrentItem")
                If firstNextItemChanged Then NotifyPropertyChanged("FirstNextItem")
                NotifyPropertyChanged("FirstPreviousItem")
            End If

            stopwatch.Stop()
            If changes Then
                ' A missing current item or media item, or a MediaId of 0, is reported as empty.
                If Me.CurrentItem?.MediaItem Is Nothing OrElse Equals(Me.CurrentItem.MediaItem.MediaId, 0) Then
                    Console.WriteLine(My.Resources.OCPResources.NowPlayingChangedEmptyText)

                Else
                    Console.WriteLine(String.Format(My.Resources.OCPResources.NowPlayingChangedStartValueText,
                                                       Me.CurrentItem.MediaItem.ToString,
                                                       Me.CurrentItem.EstimatedStartDateTimeGmtXml))
                End If
            End If

            Return changes
        End Function


        ''' <summary>
        ''' Replaces one next-item slot and returns True when it was stored. Called directly, it
        ''' takes no lock.
        ''' </summary>
        Public Function SetNextItem(index As Integer, item As OcpLogItem, notifyOfChanges As Boolean) As Boolean

            ' Delete the item and don't replace it in the next items if index > = NumberNext
            If Not IsInRange(index, 0, NumberPrevNext - 1) Then
                Return False
            Else
                ' A Nothing item skips the equality test, so it is always stored and returns True.
                If item IsNot Nothing AndAlso _NextItems(index) IsNot Nothing AndAlso OCPFN.LogItemIsEqual(item, _NextItems(index), Me.Settings.UpdateOnStartTimeChange) Then
                    Return False
                Else

                    ' The item is prepared the same way SetCurrentItem prepares it, so both
                    ' comparisons see items in the same state.
                    SetOcpMediaItemIntoOcpLogItem(item)
                    _NextItems(index) = item

                    _LastUpdateReceivedUtc = DateTime.UtcNow
                    Interlocked.Increment(_ForceUpdateNeeded)

                    'Update all the old things
                    If notifyOfChanges AndAlso index = 0 Then
                        ' Only slot 0 backs a bound property, so other indexes never raise
                        ' notifications.
                        NotifyPropertyChanged("FirstNextItem")
                    End If

                    Return True

                End If

            End If

        End Function

        Public ReadOnly Property FirstNextItem As OcpLogItem
            Get
                Dim item As OcpLogItem = Nothing
                ' TryGetValue leaves item as Nothing when key 0 is missing, so this returns
                ' Nothing instead of throwing.
                _NextItems.TryGetValue(0, item)
                Return item
            End Get
        End Property

        Public Function GetNextItem(index As Integer) As OcpLogItem
            Dim item As OcpLogItem = Nothing
            ' Any index without a slot, including a negative one, returns Nothing.
            _NextItems.TryGetValue(index, item)
            Return item
        End Function

        Public Function GetNextItems() As List(Of OcpLogItem)
            Dim col = _NextItems
            If col Is Nothing Then Return Nothing

            Dim vals = col.Values
            If vals Is Nothing Then Return Nothing
            ' Returns a separate list of the slot values, so later slot changes do not alter it.
            Return vals.ToList
        End Function

        Public Function GetPreviousItem(index As Integer) As OcpLogItem
            Dim item As OcpLogItem = Nothing
            _PrevItems.TryGetValue(index, item)
            Return item
        End Function

        Public ReadOnly Property FirstPreviousItem As OcpLogItem
            Get
                Dim item As OcpLogItem = Nothing
                _PrevItems.TryGetValue(0, item)
                Return item
            End Get
        End Property

        Public Function GetPreviousItems() As List(Of OcpLogItem)
            Dim col = _PrevItems
            If col Is Nothing Then Return Nothing

            Dim vals = col.Values

            If vals Is Nothing Then Return Nothing
            Return vals.ToList
        End Function

#Region "Connection"

        ''' <summary>Information regarding the controller (from the controller list) that we are connected to</summary>
        Private _Controller As LocationInfo

        ''' <summary>The connection number of the signalR connection (client 1 or client 2?)</summary>
        Private _ControllerConnectionId As String


#End Region

#Region "App SOCIAL Status"
        Private _LastSocialReference As String

        'Twitter
        Private _LastTwitterPost As String
        Private _TwitterStatus As String

        'Facebook
        Private _LastFacebookPost As String
        Private _FacebookStatus As String
        Private _IsFacebookPostingOk As Boolean

        'Bluesky
        Private _LastBlueskyPost As String
        Private _BlueskyStatus As String
        Private _IsBlueskyPostingOk As Boolean

        'Mobile App Notification
        Private _LastAppNotificationMessage As String
        Private _AppNotificationStatus As String
        Private _IsAppNotificationOk As Boolean

#End Region

#Region "OCP Settings"

        ''' <summary>All the OCP Settings for this station</summary>
        Private WithEvents _OcpStationSettings As OCPStationSettings

#End Region
#End Region

        Public ApplicationUser As MyriadUser
        Private _Status As OcpStationRunningStatusEnum
        Private WithEvents _PeriodicTimer As System.Timers.Timer
        ''' <summary>
        ''' A SemaphoreSlim with a count of 1 lets only one holder in at a time.
        ''' </summary>
        Friend ReadOnly UpdatingInfoSemaphore As New SemaphoreSlim(1)
        Friend IsBulkChangeActive As Boolean
        Private _UpdateInProgress As Boolean
        ''' <summary>
        ''' Also a count of 1, so only one output update can hold it at a time.
        ''' </summary>
        Private ReadOnly _UpdateOutputsSemaphore As New SemaphoreSlim(1)
        Private _Items As List(Of RecentOcpItem)
        Private _TravelFlagActivatedUtc As Date?
        Private _TravelFlagDeactivatedUtc As Date?
        Private _TravelFlagIsActive As Boolean
        Private _TravelFlagDeactivatePending As Boolean
        Private ReadOnly _MyriadDatabase As MyriadDatabase
        Private _LoggingViewModel As AppLogViewModel
        ''' <summary>
        ''' Prefix for the artist-information cache keys.
        ''' </summary>
        Private Const ARTIST_CACHE_KEY_PREFIX As String = "ArtistInfo_"
        ''' <summary>
        ''' A count of 1 admits one artist-cache update at a time.
        ''' </summary>
        Private ReadOnly _UpdateArtistInfoCacheSemaphore As New SemaphoreSlim(1)
    End Class

End Namespace
