' Holds the observable state of an OCP station and drives its start and stop. The state covers
' update times, show and presenter details, controller, social and app posting status, and a
' travel flag. Most setters store a value and raise PropertyChanged only when it really differs,
' and some also notify read-only properties derived from the same field. Initialise resets update
' state, sets up logging, rebuilds Items, starts a one-shot 250 ms timer and raises Started.
' Shutdown stops the timer, empties Items, shuts down each output and raises Stopped. The travel
' methods update flag timestamps and wait on every DirectoryBroadcastListener output.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadOCP6d.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.Formats
Imports GaldeLio.MyriadOCP6d.Outputs
Imports Prism.Commands

Namespace OCP
    Partial Public Class OCPStation
        Implements INotifyPropertyChanged

        'Items
        Private ReadOnly _NextItems As New ConcurrentDictionary(Of Integer, OcpLogItem)

        ''' <summary>
        ''' UpdateItems reads both dictionaries through ToArray snapshots and numbers the rows by
        ''' position in the snapshot, not by the Integer key, so the key values never appear in
        ''' Items.
        ''' </summary>
        Private ReadOnly _PrevItems As New ConcurrentDictionary(Of Integer, OcpLogItem)

        'Force Update

        'LastUpdate

        Public Property LastUpdateReceivedUtc As DateTime
            Get
                Return Me._LastUpdateReceivedUtc
            End Get
            Set(value As DateTime)
                ' Assigning the same timestamp raises nothing. _Settings_PropertyChanged and
                ' Initialise write the backing field directly, so those changes send no
                ' notification for this property.
                If Not Me._LastUpdateReceivedUtc.Equals(value) Then
                    Me._LastUpdateReceivedUtc = value
                    NotifyPropertyChanged(NameOf(LastUpdateReceivedUtc))
                End If
            End Set
        End Property

        Public Property LastSuccessfulUpdateUtc As Date?
            Get
                Return Me._LastSuccessfulUpdateUtc
            End Get
            Set(value As Date?)
                ' Nullable Equals treats two Nothing values as equal, so clearing an already empty
                ' value is silent. The two extra notifications are needed because
                ' HasLastSuccessfulUpdate and LastSuccessfulUpdateLocal are computed from this
                ' same field and have no setters of their own.
                If Not Me._LastSuccessfulUpdateUtc.Equals(value) Then
                    Me._LastSuccessfulUpdateUtc = value
                    Me.NotifyPropertyChanged(NameOf(LastSuccessfulUpdateUtc))
                    Me.NotifyPropertyChanged(NameOf(LastSuccessfulUpdateLocal))
                    Me.NotifyPropertyChanged(NameOf(HasLastSuccessfulUpdate))
                End If
            End Set
        End Property

        Public ReadOnly Property HasLastSuccessfulUpdate As Boolean
            Get
                Return Me._LastSuccessfulUpdateUtc.HasValue
            End Get
        End Property

        Public ReadOnly Property LastSuccessfulUpdateLocal As String
            Get
                ' Date.MinValue counts as no information, the same as Nothing, so both give
                ' "--:--". Any other value is converted to local time and formatted with the
                ' current culture's default date and time pattern.
                If Me._LastSuccessfulUpdateUtc.HasValue AndAlso
                   Me._LastSuccessfulUpdateUtc.Value > Date.MinValue Then
                    Return Me.LastSuccessfulUpdateUtc.Value.ToLocalTime.ToString()
                Else
                    'Show --:-- when there is no information regarding last update.
                    Return "--:--"
                End If
            End Get
        End Property

        Public Property ShowInfo As ShowInformation
            Get
                Return Me._ShowInfo
            End Get
            Friend Set(value As ShowInformation)
                ' When the backing field is Nothing, the setter always assigns and notifies, even
                ' if value is also Nothing. Otherwise the decision rests on
                ' ShowInformation.Equals. Only code in the same assembly can set this property.
                If Me._ShowInfo Is Nothing OrElse
                   Not Me._ShowInfo.Equals(value) Then
                    Me._ShowInfo = value
                    Me.NotifyPropertyChanged(NameOf(ShowInfo))
                End If
            End Set
        End Property

        Public Property ShowPresenters As List(Of Contact)
            Get
                Return Me._ShowPresenters
            End Get
            Set(value As List(Of Contact))
                ' List(Of T).Equals is reference equality, so assigning a new list with identical
                ' contents still notifies. Changing the current list in place and assigning it
                ' back does not notify. ShowPresentersNames is notified as well because it is
                ' built from this list.
                If Me._ShowPresenters Is Nothing OrElse
                   Not Me._ShowPresenters.Equals(value) Then
                    Me._ShowPresenters = value
                    Me.NotifyPropertyChanged(NameOf(ShowPresenters))
                    Me.NotifyPropertyChanged(NameOf(ShowPresentersNames))
                End If
            End Set
        End Property

        Public ReadOnly Property ShowPresentersNames As String
            Get
                ' Presenter names are joined with a comma and a space, so presenters named A and B
                ' give "A, B". Nothing or an empty list gives an empty string.
                Return If(_ShowPresenters Is Nothing OrElse _ShowPresenters.Count = 0, "", String.Join(", ", _ShowPresenters.Select(Function(p) p.Name)))
            End Get
        End Property

        Public Property Controller As LocationInfo
            Get
                Return Me._Controller
            End Get
            Set(value As LocationInfo)
                ' Comparison uses LocationInfo.Equals. A Nothing backing field always takes the
                ' new value and notifies.
                If Me._Controller Is Nothing OrElse Not Me._Controller.Equals(value) Then
                    Me._Controller = value
                    Me.NotifyPropertyChanged(NameOf(Controller))
                End If
            End Set
        End Property

        Public Property ControllerConnectionId As String
            Get
                Return Me._ControllerConnectionId
            End Get
            Friend Set(value As String)
                ' String.Equals is an ordinal, case-sensitive comparison, so an id differing only
                ' in case counts as a change. A non-Nothing id compared with Nothing is unequal,
                ' so setting Nothing notifies.
                If Me._ControllerConnectionId Is Nothing OrElse Not Me._ControllerConnectionId.Equals(value) Then
                    Me._ControllerConnectionId = value
                    Me.NotifyPropertyChanged(NameOf(ControllerConnectionId))
                End If
            End Set
        End Property

        Public Property LastSocialReference As String
            Get
                Return Me._LastSocialReference
            End Get
            Set(value As String)
                ' This string setter pattern repeats for every post and status property below. A
                ' Nothing field always notifies, and otherwise any ordinal difference notifies.
                If _LastSocialReference Is Nothing OrElse Not Me._LastSocialReference.Equals(value) Then
                    Me._LastSocialReference = value
                    Me.NotifyPropertyChanged(NameOf(LastSocialReference))
                End If
            End Set
        End Property

        Public Property LastTwitterPost As String
            Get
                Return Me._LastTwitterPost
            End Get
            Set(value As String)
                If _LastTwitterPost Is Nothing OrElse Not Me._LastTwitterPost.Equals(value) Then
                    Me._LastTwitterPost = value
                    Me.NotifyPropertyChanged(NameOf(LastTwitterPost))
                End If
            End Set
        End Property

        Public Property TwitterStatus As String
            Get
                Return Me._TwitterStatus
            End Get
            Set(value As String)
                If _TwitterStatus Is Nothing OrElse Not Me._TwitterStatus.Equals(value) Then
                    Me._TwitterStatus = value
                    Me.NotifyPropertyChanged(NameOf(TwitterStatus))
                End If
            End Set
        End Property

        Public ReadOnly Property HasTwitterPost As Boolean
            Get
                ' These Has properties are computed on every read and treat a whitespace-only post
                ' as no post. They are not named in any PropertyChanged call in this class.
                Return Not String.IsNullOrWhiteSpace(Me.LastTwitterPost)
            End Get
        End Property

        Public ReadOnly Property HasFacebookPost As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.LastFacebookPost)
            End Get
        End Property

        Public ReadOnly Property HasBlueskyPost As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.LastBlueskyPost)
            End Get
        End Property

        Public ReadOnly Property HasAppNotificationMessage As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.LastAppNotificationMessage)
            End Get
        End Property

        Public Property LastFacebookPost As String
            Get
                Return Me._LastFacebookPost
            End Get
            Set(value As String)
                If Me._LastFacebookPost Is Nothing OrElse Not Me._LastFacebookPost.Equals(value) Then
                    Me._LastFacebookPost = value
                    Me.NotifyPropertyChanged(NameOf(LastFacebookPost))
                End If
            End Set
        End Property

        Public Property FacebookStatus As String
            Get
                Return Me._FacebookStatus
            End Get
            Set(value As String)
                If Me._FacebookStatus Is Nothing OrElse Not Me._FacebookStatus.Equals(value) Then
                    Me._FacebookStatus = value
                    Me.NotifyPropertyChanged(NameOf(FacebookStatus))
                End If
            End Set
        End Property

        Public Property IsFacebookPostingOk As Boolean
            Get
                Return Me._IsFacebookPostingOk
            End Get
            Set(value As Boolean)
                ' Boolean flag setters raise a notification only on an actual flip between True
                ' and False.
                If Not Me._IsFacebookPostingOk.Equals(value) Then
                    Me._IsFacebookPostingOk = value
                    Me.NotifyPropertyChanged(NameOf(IsFacebookPostingOk))
                End If
            End Set
        End Property

        Public Property LastBlueskyPost As String
            Get
                Return Me._LastBlueskyPost
            End Get
            Set(value As String)
                If Me._LastBlueskyPost Is Nothing OrElse Not Me._LastBlueskyPost.Equals(value) Then
                    Me._LastBlueskyPost = value
                    Me.NotifyPropertyChanged(NameOf(LastBlueskyPost))
                End If
            End Set
        End Property

        Public Property BlueskyStatus As String
            Get
                Return Me._BlueskyStatus
            End Get
            Set(value As String)
                If Me._BlueskyStatus Is Nothing OrElse Not Me._BlueskyStatus.Equals(value) Then
                    Me._BlueskyStatus = value
                    Me.NotifyPropertyChanged(NameOf(BlueskyStatus))
                End If
            End Set
        End Property

        Public Property IsBlueskyPostingOk As Boolean
            Get
                Return Me._IsBlueskyPostingOk
            End Get
            Set(value As Boolean)
                If Not Me._IsBlueskyPostingOk.Equals(value) Then
                    Me._IsBlueskyPostingOk = value
                    Me.NotifyPropertyChanged(NameOf(IsBlueskyPostingOk))
                End If
            End Set
        End Property

        Public Property LastAppNotificationMessage As String
            Get
                Return Me._LastAppNotificationMessage
            End Get
            Set(value As String)
                If Me._LastAppNotificationMessage Is Nothing OrElse Not Me._LastAppNotificationMessage.Equals(value) Then
                    Me._LastAppNotificationMessage = value
                    Me.NotifyPropertyChanged(NameOf(LastAppNotificationMessage))
                End If
            End Set
        End Property

        Public Property AppNotificationStatus As String
            Get
                Return Me._AppNotificationStatus
            End Get
            Set(value As String)
                If Me._AppNotificationStatus Is Nothing OrElse Not Me._AppNotificationStatus.Equals(value) Then
                    Me._AppNotificationStatus = value
                    Me.NotifyPropertyChanged(NameOf(AppNotificationStatus))
                End If
            End Set
        End Property

        Public Property IsAppNotificationOk As Boolean
            Get
                Return Me._IsAppNotificationOk
            End Get
            Set(value As Boolean)
                If Not Me._IsAppNotificationOk.Equals(value) Then
                    Me._IsAppNotificationOk = value
                    Me.NotifyPropertyChanged(NameOf(IsAppNotificationOk))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Relays each settings change with the settings object as sender, so subscribers can react
        ''' without holding their own reference to the settings.
        ''' </summary>
        Public Event SettingsPropertyChanged As EventHandler(Of PropertyChangedEventArgs)

        ''' <summary>
        ''' The Handles clause binds to the WithEvents field, so assigning a new object through
        ''' Settings moves this handler to that object and detaches it from the old one.
        ''' </summary>
        Private Sub _Settings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _OcpStationSettings.PropertyChanged
            Select Case e.PropertyName
                ' Writing the field directly makes the next cycle see a fresh receive time, and no
                ' PropertyChanged is raised for LastUpdateReceivedUtc. Other setting names only
                ' pass through to the relay below.
                Case NameOf(OCPStationSettings.IsEnabled)
                    'IsEnabled changed so set LastUpdateReceivedUtc to force update check next cycle
                    Me._LastUpdateReceivedUtc = Date.UtcNow
            End Select
            ' Raised for every settings property, IsEnabled included, after any local handling
            ' above.
            RaiseEvent SettingsPropertyChanged(sender, e)
        End Sub

        Public Property Settings As OCPStationSettings
            Get
                Return Me._OcpStationSettings
            End Get
            Set(value As OCPStationSettings)
                ' Comparison uses OCPStationSettings.Equals. A Nothing field always takes the new
                ' object, even if value is Nothing.
                If Me._OcpStationSettings Is Nothing OrElse Not Me._OcpStationSettings.Equals(value) Then
                    Me._OcpStationSettings = value
                    NotifyPropertyChanged(NameOf(Settings))
                    ' A blank StationReference is replaced with a default built from StationId, so
                    ' StationId 7 gives "StationId7". This runs after the Settings notification,
                    ' so listeners see the default only on a later read.
                    If Me._OcpStationSettings IsNot Nothing AndAlso
                       String.IsNullOrWhiteSpace(Me._OcpStationSettings.StationReference) Then
                        Me._OcpStationSettings.StationReference = $"StationId{StationId}"
                    End If
                End If
            End Set
        End Property

        Public Property Status As OcpStationRunningStatusEnum
            Get
                Return _Status
            End Get
            Set(value As OcpStationRunningStatusEnum)
                If Not Me._Status.Equals(value) Then
                    Me._Status = value
                    NotifyPropertyChanged(NameOf(Status))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns False with no settings, and returns True without side effects if the station is
        ''' already Running. Any other status runs the full start sequence, which ends with Status
        ''' set to Running.
        ''' </summary>
        Public Function Initialise(baseLoggingPath As String) As Boolean
            'Check Return Early Conditions
            If Me.Settings Is Nothing Then
                Return False
            ElseIf Me.Status = OcpStationRunningStatusEnum.Running Then
                Return True
            End If

            Dim methodName = "Initialise"
            Dim debugMessageLocal As String
            ' EnterMethod and ExitMethod are paired at entry and at the single success exit. The
            ' early returns above happen before EnterMethod, so no pair is needed there.
            EnterMethod(methodName, am5:=True)

            'We've not started up so Force a full update soon
            Me._LastUpdateReceivedUtc = DateTime.UtcNow

            ' The start message is built from the station name and reference. It goes to the
            ' console with a fixed-format timestamp and also goes to Append.
            debugMessageLocal = String.Format(OCPResources.StartingOCPStationValueText,
                                              Me.StationInfo.StationName, Me.Settings?.StationReference)
            Console.WriteLine("{0} {1}", Date.Now.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSSFFF), debugMessageLocal)
            Append(debugMessageLocal, am5:=True)

            ' The log file name comes from the station name passed through SanitiseFilename, with
            ' date-based file flags.
            Me.Logging.SetupLogging(baseLoggingPath, SanitiseFilename(Me.StationInfo.StationName), AppLog.FileFlags.Date, False)


            ' Interlocked makes the reset of the force-update counter atomic against any other
            ' thread touching it.
            Interlocked.Exchange(Me._ForceUpdateNeeded, 0)

            'Clear Items
            Me.UpdateItems()

            'Start the Receive Data Processing Thread
            Task.Run(Async Function()
                     End Function)

            'Start the monitor watchdog thread
            Me._PeriodicTimer = New System.Timers.Timer(250) With {
                .AutoReset = False
            }

            ' Status becomes Running before the outputs are logged and the timer starts. Status
            ' Running is also what makes a repeated Initialise return True early.
            Me.Status = OcpStationRunningStatusEnum.Running
            Me.AddToLog(Localisation.My.Resources.GeneralResources.InitialisedText, True)

            ' Writes one log line for each configured output, using its DestinationText.
            For Each output In Me.Outputs
                Me.AddToLog(String.Format(OCPResources.AddedOutputValueText, output.DestinationText), True)
            Next

            ' The timer is started last, after logging. AutoReset False on a System.Timers.Timer
            ' means it fires once per Start.
            Me._PeriodicTimer.Start()

            RaiseEvent Started(Me, EventArgs.Empty)

            ExitMethod(methodName, am5:=True)
            Return True
        End Function

        ''' <summary>
        ''' Only Stopped returns early. Any other status, including one where Initialise never ran,
        ''' goes through the full shutdown.
        ''' </summary>
        Public Sub Shutdown()
            If Me.Status = OcpStationRunningStatusEnum.Stopped Then
                Return
            End If
            Dim methodName = "Shutdown"
            EnterMethod(methodName, am5:=True)

            ' The null-conditional call covers the case where no timer was ever created. Dropping
            ' the reference lets the next Initialise build a fresh one.
            Me._PeriodicTimer?.Stop()
            Me._PeriodicTimer = Nothing

            ' Items becomes an empty list instead of being rebuilt through UpdateItems, so the
            ' Current, Presenter and social rows disappear until UpdateItems runs again.
            Me.Items = New List(Of RecentOcpItem)

            ' Outputs are shut down one after another on the calling thread before Status changes
            ' to Stopped.
            For Each output In Me.Outputs
                output.ShutdownOutput()
            Next

            Me.Status = OcpStationRunningStatusEnum.Stopped

            ' Metrics are sent after Status is already Stopped and before the Stopped event is
            ' raised.
            Me.SendTrackedEventsToMetrics()

            Me.AddToLog(Localisation.My.Resources.GeneralResources.ShutdownText, True)
            RaiseEvent Stopped(Me, EventArgs.Empty)

            ExitMethod(methodName, am5:=True)
        End Sub

#Region "Force Update"

        ''' <summary>
        ''' Prism's DelegateCommand checks CanExecuteForceUpdate only when RaiseCanExecuteChanged is
        ''' called, which the UpdateInProgress setter does.
        ''' </summary>
        Public ReadOnly Property ForceUpdateCommand As New DelegateCommand(AddressOf ExecuteForceUpdateAsync, AddressOf CanExecuteForceUpdate)

        ''' <summary>
        ''' The command is disabled while an update runs and when there is no output collection or
        ''' it is empty. For example, a station with zero outputs can never force an update.
        ''' </summary>
        Private Function CanExecuteForceUpdate() As Boolean
            Return Not Me.UpdateInProgress AndAlso
                   Me.Outputs IsNot Nothing AndAlso
                   Me.Outputs.Any
        End Function

#End Region

        Public Property UpdateInProgress As Boolean
            Get
                Return _UpdateInProgress
            End Get
            Private Set(value As Boolean)
                ' On a real change this notifies first, then refreshes the aggregate status, then
                ' re-queries the command. A bound control then enables or disables itself as
                ' updates start and finish.
                If Not Me._UpdateInProgress.Equals(value) Then
                    Me._UpdateInProgress = value
                    Me.NotifyPropertyChanged(NameOf(UpdateInProgress))

                    Me.UpdateAggregateStatus()

                    ' ForceUpdateCommand is assigned where it is declared, so it needs no null
                    ' check here.
                    Me.ForceUpdateCommand.RaiseCanExecuteChanged()
                End If
            End Set
        End Property

        Public Property Items As List(Of RecentOcpItem)
            Get
                Return Me._Items
            End Get
            Private Set(value As List(Of RecentOcpItem))
                ' Items is compared by reference, so each new list built by UpdateItems or
                ' Shutdown always notifies.
                If Me._Items Is Nothing OrElse Not Me._Items.Equals(value) Then
                    Me._Items = value
                    Me.NotifyPropertyChanged(NameOf(Items))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Builds the full list before one assignment to Items, so listeners see a single change.
        ''' Row order is previous items (highest number first), Current, next items (from 1 up),
        ''' Presenter, Facebook, Bluesky, AppNotification. With 2 previous and 1 next item that
        ''' gives 8 rows: Previous 2, Previous 1, Current, Next 1 and the four fixed rows.
        ''' </summary>
        Private Sub UpdateItems()
            Dim tempListLocal = New List(Of RecentOcpItem)

            Dim tempItemLocal As RecentOcpItem

            Dim prevItemsLocal = _PrevItems.ToArray
            ' Counting down means row "Previous N" shows snapshot element N-1. With three entries,
            ' the first row is Previous 3 from element 2 and the last is Previous 1 from element
            ' 0.
            For prevIndexLocal = prevItemsLocal.Count To 1 Step -1
                tempItemLocal = New RecentOcpItem("Previous", prevIndexLocal, "", "", "", RecentOcpItem.ItemTypeEnum.Previous)

                Dim itemLocal = prevItemsLocal(prevIndexLocal - 1).Value
                ' A Nothing entry still gives a row, described as Unknown, with MediaId and
                ' Information left empty.
                If itemLocal Is Nothing Then
                    tempItemLocal.Description = MyriadItemTypes.Unknown.ToString
                Else
                    tempItemLocal.Description = itemLocal.ItemType.ToString
                    tempItemLocal.MediaId = itemLocal.MediaId.ToInvariantString
                    tempItemLocal.Information = itemLocal.NowPlayingDescription
                End If

                tempListLocal.Add(tempItemLocal)
            Next

            ' The Current row is always present, with "--" in place of a number, even when
            ' CurrentItem is Nothing.
            tempItemLocal = New RecentOcpItem("Current", "--", "", "", "", RecentOcpItem.ItemTypeEnum.Current)
            If Me.CurrentItem Is Nothing Then
                tempItemLocal.Description = MyriadItemTypes.Unknown.ToString
            Else
                tempItemLocal.Description = Me.CurrentItem.ItemType.ToString
                tempItemLocal.MediaId = Me.CurrentItem.MediaId.ToInvariantString
                tempItemLocal.Information = Me.CurrentItem.NowPlayingDescription
            End If
            tempListLocal.Add(tempItemLocal)

            Dim nextItemsLocal = _NextItems.ToArray
            ' Next rows count up, so "Next N" shows snapshot element N-1, the reverse of the
            ' Previous loop's direction.
            For nextIndexLocal = 1 To nextItemsLocal.Count
                tempItemLocal = New RecentOcpItem("Next", nextIndexLocal, "", "", "", RecentOcpItem.ItemTypeEnum.Next)

                Dim itemLocal = nextItemsLocal(nextIndexLocal - 1).Value
                If itemLocal Is Nothing Then
                    tempItemLocal.Description = MyriadItemTypes.Unknown.ToString
                Else
                    tempItemLocal.Description = itemLocal.ItemType.ToString
                    tempItemLocal.MediaId = itemLocal.MediaId.ToInvariantString
                    tempItemLocal.Information = itemLocal.NowPlayingDescription
                End If

                tempListLocal.Add(tempItemLocal)
            Next

            ' The Presenter text is the full name followed directly by the login in parentheses,
            ' with no space. Full name X and login Y give "X(Y)". A blank login shows only the
            ' name, and a Nothing ShowInfo gives an empty string.
            tempItemLocal = New RecentOcpItem("Presenter", "--",
                                              GeneralResources.NotApplicableInitialsText,
                                              GeneralResources.NotApplicableInitialsText,
                                              $"{Me.ShowInfo?.UserFullName}{If(String.IsNullOrWhiteSpace(Me.ShowInfo?.UserLoginName), "", $"({Me.ShowInfo?.UserLoginName})")}",
                                              RecentOcpItem.ItemTypeEnum.Presenter)
            tempListLocal.Add(tempItemLocal)

            ' Each social row carries the last post text as its information, so a Nothing or empty
            ' post still produces a row.
            tempItemLocal = New RecentOcpItem("Facebook", "--",
                                              "", GeneralResources.NotApplicableInitialsText,
                                              Me.LastFacebookPost,
                                              RecentOcpItem.ItemTypeEnum.Social)
            tempListLocal.Add(tempItemLocal)

            tempItemLocal = New RecentOcpItem("Bluesky", "--",
                                              "", GeneralResources.NotApplicableInitialsText,
                                              Me.LastBlueskyPost,
                                              RecentOcpItem.ItemTypeEnum.Social)
            tempListLocal.Add(tempItemLocal)

            tempItemLocal = New RecentOcpItem("AppNotification", "--",
                                              "", GeneralResources.NotApplicableInitialsText,
                                              Me.LastAppNotificationMessage,
                                              RecentOcpItem.ItemTypeEnum.Social)
            tempListLocal.Add(tempItemLocal)

            Me.Items = tempListLocal
        End Sub

        Public Property TravelFlagActivatedUtc As Date?
            Get
                Return Me._TravelFlagActivatedUtc
            End Get
            Set(value As Date?)
                ' Nullable Equals means clearing an already cleared timestamp raises no
                ' notification.
                If Not Me._TravelFlagActivatedUtc.Equals(value) Then
                    Me._TravelFlagActivatedUtc = value
                    Me.NotifyPropertyChanged(NameOf(TravelFlagActivatedUtc))
                End If
            End Set
        End Property

        Public Property TravelFlagDeactivatedUtc As Date?
            Get
                Return Me._TravelFlagDeactivatedUtc
            End Get
            Set(value As Date?)
                If Not Me._TravelFlagDeactivatedUtc.Equals(value) Then
                    Me._TravelFlagDeactivatedUtc = value
                    Me.NotifyPropertyChanged(NameOf(TravelFlagDeactivatedUtc))
                End If
            End Set
        End Property

        Public Property TravelFlagIsActive As Boolean
            Get
                Return Me._TravelFlagIsActive
            End Get
            Private Set(value As Boolean)
                If Not Me._TravelFlagIsActive.Equals(value) Then
                    Me._TravelFlagIsActive = value
                    Me.NotifyPropertyChanged(NameOf(TravelFlagIsActive))
                End If
            End Set
        End Property

        Public Property TravelFlagDeactivatePending As Boolean
            Get
                Return Me._TravelFlagDeactivatePending
            End Get
            Set(value As Boolean)
                If Not Me._TravelFlagDeactivatePending.Equals(value) Then
                    Me._TravelFlagDeactivatePending = value
                    Me.NotifyPropertyChanged(NameOf(TravelFlagDeactivatePending))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stamps the activation time, cancels any pending deactivation, then marks the flag active
        ''' before touching outputs. The caller is blocked until every matching output's task ends.
        ''' If any task faults, WaitAll throws AggregateException, but only after all the tasks have
        ''' completed.
        ''' </summary>
        Public Sub TravelActivateFlag()
            Me.TravelFlagActivatedUtc = Date.UtcNow
            Me.TravelFlagDeactivatePending = False
            Me.TravelFlagDeactivatedUtc = Nothing
            Me.TravelFlagIsActive = True

            ' The query is deferred and is enumerated once by the loop below. Nothing entries are
            ' skipped, and only DirectoryBroadcastListener outputs are chosen.
            Dim unplugOutputsLocal = From ocpOutput In Me.Outputs
                                     Where ocpOutput IsNot Nothing AndAlso
                                           ocpOutput.OutputType = OutputTypeEnum.DirectoryBroadcastListener
            Dim unplugTasksLocal As New List(Of Task)
            For Each unplugOutput In unplugOutputsLocal
                unplugTasksLocal.Add(unplugOutput.SetTravelFlagAsync())
            Next
            ' With no matching outputs the array is empty and WaitAll returns at once.
            Task.WaitAll(unplugTasksLocal.ToArray())

        End Sub

        ''' <summary>
        ''' Only records that deactivation is pending and when it was requested. TravelFlagIsActive
        ''' and the outputs stay unchanged until TravelClearFlag runs, and that method then resets
        ''' both timestamps to Nothing.
        ''' </summary>
        Public Sub TravelClearFlagPending()
            Me.TravelFlagDeactivatePending = True
            Me.TravelFlagDeactivatedUtc = Date.UtcNow
        End Sub

        ''' <summary>
        ''' Resets every travel timestamp and flag before calling outputs, so the station reports
        ''' inactive even while the output tasks are still running.
        ''' </summary>
        Public Sub TravelClearFlag()
            Me.TravelFlagActivatedUtc = Nothing
            Me.TravelFlagDeactivatePending = False
            Me.TravelFlagDeactivatedUtc = Nothing
            Me.TravelFlagIsActive = False

            Dim plugOutputsLocal = From ocpOutput In Me.Outputs
                                   Where ocpOutput IsNot Nothing AndAlso
                                         ocpOutput.OutputType = OutputTypeEnum.DirectoryBroadcastListener
            Dim plugTasksLocal As New List(Of Task)
            For Each plugOutput In plugOutputsLocal
                plugTasksLocal.Add(plugOutput.ClearTravelFlagAsync())
            Next

            ' Blocks the caller like TravelActivateFlag. The same AggregateException behaviour
            ' applies if any clear task faults.
            Task.WaitAll(plugTasksLocal.ToArray)
        End Sub

    End Class

End Namespace
