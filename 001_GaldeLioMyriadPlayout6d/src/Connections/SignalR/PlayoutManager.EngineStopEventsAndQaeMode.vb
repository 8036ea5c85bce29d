' Hub calls on the playout manager that let a signed-in client stop receiving media engine events
' and drive the selected station's QAE. Every call checks authentication first. The QAE calls then
' need an open database, a selected station and a QAE that has state. At the first missing one
' they return a failed result carrying a resource message instead of throwing. Go and mode changes
' are handed to the station's QAE object, and its Boolean outcome is wrapped in a BooleanResult.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR

Namespace Connections.SignalR

    Partial Class PlayoutManager
        Inherits EngineManagerBase(Of IPlayoutManagerCallback)
        Implements IPlayoutManager

        ''' <summary>
        ''' Takes the caller's connection out of the station's media engine group, whose name
        ''' depends on the Boolean passed to GetMediaEngineGroupName. The rapid-position group is
        ''' left only when rapidPositionUpdates is True, so a client that joined it must pass True
        ''' to stop those messages. Any exception from a group removal becomes a failed result
        ''' holding that exception.
        ''' </summary>
        Public Overrides Async Function MediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult)
            Debug.EnterMethod()
            If Not IsAuthenticated() Then
                Debug.ExitMethod(My.Resources.GeneralResources.NotAuthenticatedText)
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            Dim stationId = GetSelectedStationId()
            Debug.Append($"Resolved SelectedStationId: '{stationId}'")
            Try
                Await Groups.Remove(Context.ConnectionId, GetMediaEngineGroupName(stationId, False))
                If rapidPositionUpdates Then
                    Await Groups.Remove(Context.ConnectionId, GetMediaEngineGroupName(stationId, True))
                End If
                Debug.ExitMethod()
                Return New BooleanResult(True)
            Catch ex As Exception
                Debug.ExitMethod($"Failed {ex.Message}")
                Return New BooleanResult(False, ex)
            End Try
        End Function


        ''' <summary>
        ''' Returns the QAE state object itself on success. On failure it returns Nothing together
        ''' with the reason text.
        ''' </summary>
        Public Async Function QaeGetState() As Task(Of ObjectResult(Of QaeState))

            If Not IsAuthenticated() Then
                Await Task.CompletedTask
                Return New ObjectResult(Of QaeState)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            ' The null-conditional operator makes a missing application object count the same as
            ' having no database open.
            If My.Application?.MyriadDatabase Is Nothing Then
                Return New ObjectResult(Of QaeState)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If
            ' make sure a station is open
            Dim activeStation = GetSelectedStation()
            If activeStation Is Nothing Then
                Return New ObjectResult(Of QaeState)(Nothing, My.Resources.DatabaseResources.StationNotOpenText)
            End If
            ' make sure a qae is open
            Dim qae = activeStation.Qae

            ' One test covers two cases: a station without a QAE and a QAE that has no state yet.
            If qae?.QaeState Is Nothing Then Return New ObjectResult(Of QaeState)(Nothing, My.Resources.PlayoutStringResources.NoQaeText)
            Return New ObjectResult(Of QaeState)(qae.QaeState)

        End Function

        Public Async Function QaeGo() As Task(Of BooleanResult) Implements IPlayoutManager.QaeGo

            ' The event is tracked before the checks run, so rejected attempts are counted too.
            MetricsWatcher.TrackEvent("QaeGo")

            If Not IsAuthenticated() Then
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            If My.Application?.MyriadDatabase Is Nothing Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If
            ' make sure a station is open
            Dim activeStation = GetSelectedStation()
            If activeStation Is Nothing Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
            End If
            ' make sure a qae is open
            Dim qae = activeStation.Qae

            ' OrElse short-circuits, so IsRunning is read only when a state exists. A QAE that
            ' exists but is stopped is refused.
            If qae?.QaeState Is Nothing OrElse qae.QaeState.IsRunning = False Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoQaeQaeNotRunningText)
            End If

            ' The Go is always recorded with the Manual reason.
            Dim result = Await qae.GoPressedAsync(QnxtAudioEngine.QaeGoReasonEnum.Manual)
            Return New BooleanResult(result)

        End Function


        Public Async Function QaeChangeMode(mode As QaeModeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.QaeChangeMode

            MetricsWatcher.TrackEvent("QaeChangeMode")

            If Not IsAuthenticated() Then
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            If My.Application?.MyriadDatabase Is Nothing Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If
            ' make sure a station is open
            Dim activeStation = GetSelectedStation()
            If activeStation Is Nothing Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
            End If
            ' make sure a qae is open
            Dim qae = activeStation.Qae

            If qae?.QaeState Is Nothing Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoQaeText)
            End If

            ' Picks the log item the mode change is anchored on. For example, if the QAE is in
            ' Auto, the last highlighted log item's sequence is used. In any other mode, the
            ' current main item's sequence is used.
            Dim logItemSequence = If(qae.QaeState.Mode = QaeModeEnum.Auto, qae.LastHighlightedLogItemSequence, qae.QaeState.MainItemSequence)
            ' The reason is fixed as Manual. The three trailing flags are passed through as given.
            Dim result = Await qae.ChangeModeAsync(logItemSequence, mode, IQae.ChangeModeReasonEnum.Manual, False, False, True)
            Return New BooleanResult(result)

        End Function


        ''' <summary>
        ''' Metrics use the same event name as QaeChangeMode, so the two entry points are counted
        ''' together. The caller's params object is changed in place before it is passed on.
        ''' </summary>
        Public Async Function QaeChangeModeParams(params As IQae.ChangeModeParams) As Task(Of BooleanResult) Implements IPlayoutManager.QaeChangeModeParams

            MetricsWatcher.TrackEvent("QaeChangeMode")

            If Not IsAuthenticated() Then
                Return New BooleanResult(False, My.Resources.GeneralResources.NotAuthenticatedText)
            End If
            If My.Application?.MyriadDatabase Is Nothing Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseOpenText)
            End If
            ' make sure a station is open
            Dim activeStation = GetSelectedStation()
            If activeStation Is Nothing Then
                Return New BooleanResult(False, My.Resources.DatabaseResources.StationNotOpenText)
            End If
            ' make sure a qae is open
            Dim qae = activeStation.Qae

            If qae?.QaeState Is Nothing Then
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoQaeText)
            End If

            ' force current reason to be manual (otherwise mode change is confused)
            params.PromptStartAfterCurrent = False
            ' Manual and OperatorShortcut pass through unchanged. Any other reason is overwritten
            ' with Manual, so a request arriving with another reason reaches ChangeModeAsync as
            ' Manual, with PromptStartAfterCurrent already cleared.
            Select Case params.Reason
                Case IQae.ChangeModeReasonEnum.Manual, IQae.ChangeModeReasonEnum.OperatorShortcut
                Case Else
                    params.Reason = IQae.ChangeModeReasonEnum.Manual
            End Select

            Dim result = Await qae.ChangeModeAsync(params)
            Return New BooleanResult(result)

        End Function

    End Class

End Namespace
