' Serves the playout manager's SignalR calls for a station's split player and its media engine:
' the upcoming advert breaks, joining or leaving the split player event group, and the encoder
' state. Each method checks authentication first and reports failure through a result object
' rather than throwing. Subscription works by adding or removing the caller's connection in a
' per-station group named by SharedFn.GetSplitPlayerGroupName. Start and stop pick the same
' station when none is selected, the first active one, so a stop leaves the group that the
' matching start joined.
Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DiagnosticTrace.BRDebug
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports Microsoft.AspNet.SignalR

Namespace Connections.SignalR

Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager


    ''' <summary>
    ''' Tries to find the current Advert Break in the specified Split Player
    ''' </summary>
    Public Async Function ReadCurrentSplitPlayerBreaks() As Task(Of ObjectResult(Of List(Of AdvertBreak))) Implements IPlayoutManager.ReadCurrentSplitPlayerBreaks


        ' Each early exit returns a result carrying only a fail message, so the client can show
        ' why no breaks came back.
        If Not IsAuthenticated() Then Return New ObjectResult(Of List(Of AdvertBreak)) With {.FailMessage = Localisation.My.Resources.GeneralResources.NotAuthenticatedText}

        If My.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of List(Of AdvertBreak)) With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText}
        Dim Station As ActiveStationInfo = GetSelectedStation()
        If Station Is Nothing Then Return New ObjectResult(Of List(Of AdvertBreak)) With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText}
        Dim SelectedStation As ActiveStationInfo = Station

        If SelectedStation.LocalSplitPlayer Is Nothing Then
            ' This awaits an already completed task, so the method still has an await on this path
            ' and returns at once.
            Await Task.CompletedTask

            Return New ObjectResult(Of List(Of AdvertBreak)) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotConnectedToCompatibleSplitPlayerText}
        Else

            With SelectedStation.LocalSplitPlayer
                Dim Compare As DateTime = .CurrentAdvertBreakDateTimeUtc
                ' A current break time at or below Date.MinValue means the split player has none,
                ' so the cutoff becomes the start of the current UTC hour. At 14:37 UTC the cutoff
                ' is today at 14:00.
                If Compare <= Date.MinValue Then
                    Compare = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour)
                End If

                ' Nothing is a failure, but an empty list gives a successful result holding an
                ' empty list.
                Dim AllBreaks As List(Of AdvertBreak) = .GetAdvertBreaks()
                If AllBreaks Is Nothing Then Return New ObjectResult(Of List(Of AdvertBreak)) With {.FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoBreaksFoundText}
                ' The filter is strictly later than the cutoff, so a break whose reference time
                ' equals the current break time, or exactly 14:00 in the example, is left out. The
                ' rest are sorted earliest first.
                Dim Breaks As List(Of AdvertBreak) = (From b As AdvertBreak In AllBreaks
                                                      Where b.ReferenceDateTimeUtc > Compare
                                                      Order By b.ReferenceDateTimeUtc).ToList()
                Return New ObjectResult(Of List(Of AdvertBreak))(Breaks)

            End With
        End If
    End Function

    Public Async Function SplitPlayerStartEvents() As Task(Of BooleanResult) Implements IPlayoutManager.SplitPlayerStartEvents

        Dim SelectedStationId As Integer
        Dim Station As ActiveStationInfo


        EnterMethod(NameOf(SplitPlayerStartEvents))
        If Not IsAuthenticated() Then
            ExitMethod(Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
            Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
        End If
        ' A negative id means no station is selected for this caller.
        SelectedStationId = GetSelectedStationId()
        Append($"Resolved SelectedStationId: '{SelectedStationId}'")
        Station = Nothing
        If SelectedStationId < 0 Then
            ' no selected station so just, use the first station.
            Dim FirstActive = My.Application.ActiveStations.FirstOrDefault
            Station = FirstActive.Value
            If Station IsNot Nothing Then SelectedStationId = FirstActive.Key
        ElseIf Not My.Application.ActiveStations.TryGetValue(SelectedStationId, Station) Then
            ExitMethod(MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationNotFound0Text, SelectedStationId))
        End If

        If Station Is Nothing Then
            ExitMethod("Station not opened")
            Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.Station0NotOpenedText, SelectedStationId))
        End If
        Append($"Resolved Station :{Station.ToString}")
        Try
            ' While the connection stays in this group, messages sent to the station's split
            ' player group reach this caller.
            Await Groups.Add(Context.ConnectionId, SharedFn.GetSplitPlayerGroupName(SelectedStationId))
            ExitMethod()
            Return New BooleanResult(True)
        Catch ex As Exception
            ExitMethod($"Failed {ex.Message}")
            ' The exception goes into the result instead of propagating to the SignalR caller.
            Return New BooleanResult(False, ex)
        End Try
    End Function

    Public Async Function SplitPlayerStopEvents() As Task(Of BooleanResult) Implements IPlayoutManager.SplitPlayerStopEvents
        Dim SelectedStationId As Integer

        EnterMethod(NameOf(SplitPlayerStopEvents))
        If Not IsAuthenticated() Then
            ExitMethod(Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
            Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
        End If
        ' Unlike starting, stopping does not check that the station is open. With no selected
        ' station it leaves the first active station's group, the one starting joined.
        SelectedStationId = GetSelectedStationId()
        ' With no selection and no active stations, the negative id is passed on unchanged to
        ' build the group name.
        If SelectedStationId < 0 AndAlso My.Application.ActiveStations.Count > 0 Then SelectedStationId = My.Application.ActiveStations.FirstOrDefault().Key
        Append($"Resolved SelectedStationId: '{SelectedStationId}'")
        Try
            Await Groups.Remove(Context.ConnectionId, SharedFn.GetSplitPlayerGroupName(SelectedStationId))
            ExitMethod()
            Return New BooleanResult(True)
        Catch ex As Exception
            ExitMethod($"Failed {ex.Message}")
            Return New BooleanResult(False, ex)
        End Try
    End Function
    Public Overrides Async Function GetMediaEngineEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String))) Implements IEngineManager.GetMediaEngineEncodersStateAsync

        EnterMethod()
        ' ExitMethod ends the trace and hands back the failure result given to it, so one line
        ' both logs and returns.
        If Not IsAuthenticated() Then Return ExitMethod(New ObjectResult(Of List(Of String))(Nothing, "Not Authenticated"), "not logged in")

        Dim RegisteredMe As MyriadMediaEngineCore6.MediaEngine = GetMyMediaEngine()
        If RegisteredMe Is Nothing Then
            Await Task.CompletedTask
            Return ExitMethod(New ObjectResult(Of List(Of String))(Nothing, "Media Engine not found"), "Engine not found")

        Else
            Try
                ' Only a Standard player type has its remote client asked for encoder state. Any
                ' other type gets a failure result.
                Select Case RegisteredMe.PlayersType
                    Case MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.Standard
                        Return Await RegisteredMe.RemoteMediaEngineClient.GetEncodersStateAsync()
                    Case Else
                        ' other type of player, just return nothing.
                        Await Task.CompletedTask
                        Return New ObjectResult(Of List(Of String))(Nothing, "Not connected to a compatible Media Engine")
                End Select
            Catch ex As Exception
                ' ReportError turns the exception into the message, and the exception also travels
                ' with the failed result.
                Dim ResultMessage As String = ReportError("requesting the Encoders state from the Remote Media Engine", ex)
                Return New ObjectResult(Of List(Of String))(ResultMessage, ex)
            Finally
                ' The Finally block ends the trace on every path out of the Try, including the
                ' returns inside the Select.
                ExitMethod()
            End Try
        End If
    End Function

End Class


End Namespace
