' Exposes a station's on-air control and now-playing state over HTTP. Every action first resolves
' the station with Commands.Processor.GetActiveStation and returns a failed result if the station,
' its OnAir controller or its current info is missing. Each call is counted in the metrics watcher
' held by one static shared instance. The write actions change the in-memory current info, then
' call SynchroniseStationCurrentInfo, then notify the media engine, the billboard file, the
' external connections and the split manager. Exceptions inside the try blocks come back as failed
' results that carry the exception; they are not rethrown.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports Newtonsoft.Json

Namespace Connections.Api

    Public Class OnAirController
        Inherits ApiController

        ''' <summary>
        ''' Only set when the class is constructed with True. Instances built with the parameterless
        ''' constructor, or with False, leave it Nothing, which is why every action reads
        ''' SharedInstance.SharedMetrics instead of its own field.
        ''' </summary>
        Friend SharedMetrics As ObjectWatcher

        ''' <summary>
        ''' Created once per process. Its watcher gathers the counters from all requests, whichever
        ''' controller instance serves them.
        ''' </summary>
        Private Shared ReadOnly SharedInstance As New OnAirController(True)
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Passing False gives the same result as the parameterless constructor: no watcher is
        ''' created.
        ''' </summary>
        Public Sub New(isSharedInstance As Boolean)
            If (isSharedInstance) Then
                SharedMetrics = New ObjectWatcher(Me, True, True)
            End If
        End Sub


        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetStatus(Optional stationId As Integer = -1) As EnumResult(Of MyriadDatabaseCore6.OnAirControl.StatusEnum)
            Const methodName As String = "GetStatus"
            ___BRDebug.EnterMethod2(DebugMode.WebApi, $"stationId: {stationId}")
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", methodName)
            Dim station = Commands.Processor.GetActiveStation(stationId)
            If (station Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
                ' The failure result pairs the value 0 with a message, so callers must look at the
                ' message or failure state and not only at the enum value.
                Return New EnumResult(Of MyriadDatabaseCore6.OnAirControl.StatusEnum)(0, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            End If
            If (station.OnAir Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "No OnAir Control")
                Return New EnumResult(Of MyriadDatabaseCore6.OnAirControl.StatusEnum)(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveAnOnairControllerText)
            End If
            ' The status comes straight from the station's OnAir controller; nothing here caches
            ' or converts it.
            Dim result = station.OnAir.Status
            ___BRDebug.ExitMethod2(DebugMode.WebApi, $"result: {result}")
            Return New EnumResult(Of MyriadDatabaseCore6.OnAirControl.StatusEnum)(result)
        End Function

        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Function RequestControl(Optional stationId As Integer = -1) As BooleanResult
            Const methodName As String = "RequestControl"
            ___BRDebug.EnterMethod2(DebugMode.WebApi, $"stationId: {stationId}")
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", methodName)
            Dim station = Commands.Processor.GetActiveStation(stationId)
            If (station Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
                Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            End If
            If (station.OnAir Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "No OnAir Control")
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveAnOnairControllerText)
            End If
            ' Whatever RequestOnAirControl returns is passed straight through, so False here means
            ' the controller refused the request, not that the station was missing.
            Dim result As Boolean = station.OnAir.RequestOnAirControl(RequestReasonEnum.WebController, True)
            ___BRDebug.ExitMethod2(DebugMode.WebApi, $"result: {result}")
            Return New BooleanResult(result)
        End Function

        <HttpPost>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Function ReleaseControl(Optional stationId As Integer = -1) As BooleanResult
            Const methodName As String = "ReleaseControl"
            ___BRDebug.EnterMethod2(DebugMode.WebApi, $"stationId: {stationId}")
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", methodName)
            Dim station = Commands.Processor.GetActiveStation(stationId)
            If (station Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
                Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            End If
            If (station.OnAir Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "No OnAir Control")
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationDoesNotHaveAnOnairControllerText)
            End If
            ' The release call's outcome is not checked. Once the station and its OnAir controller
            ' exist, success is reported.
            station.OnAir.ReleaseOnAirControl(ReleaseReasonEnum.WebController, True)
            ___BRDebug.ExitMethod2(DebugMode.WebApi, $"result: {True}")
            Return New BooleanResult(True)
        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetNowPlaying(Optional stationId As Integer = -1) As ObjectResult(Of List(Of MyriadPlayoutCore6.Commands.ProcessorBase.SimpleNowPlayingItem))
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetNowPlaying")
            Dim station = Commands.Processor.GetActiveStation(stationId)
            If (station Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
                Return New ObjectResult(Of List(Of MyriadPlayoutCore6.Commands.ProcessorBase.SimpleNowPlayingItem))(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            End If
            ' The current info is looked up by the resolved station's own StationId and not by the
            ' stationId argument, so the default of -1 still reaches the real station's data.
            Dim nowPlaying = MyriadConnectionBase.GetStationCurrentInfo(station.StationInfo.StationId)
            If (nowPlaying Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "Now Playing information not found")
                Return New ObjectResult(Of List(Of MyriadPlayoutCore6.Commands.ProcessorBase.SimpleNowPlayingItem))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NowPlayingInformationNotFoundText)
            Else
                Try
                    Dim result As New List(Of MyriadPlayoutCore6.Commands.ProcessorBase.SimpleNowPlayingItem)
                    ' If the current info has no item collection, the loop is skipped and an empty
                    ' list is returned as a success, not as a failure.
                    Dim ocpLogItems = nowPlaying?.GetCurrentOcpLogItems(True)
                    If (ocpLogItems IsNot Nothing) Then
                        For Each logItem In ocpLogItems
                            result.Add(New MyriadPlayoutCore6.Commands.ProcessorBase.SimpleNowPlayingItem(logItem))
                        Next
                    End If

                    ___BRDebug.ExitMethod2(DebugMode.WebApi, "")
                    Return New ObjectResult(Of List(Of MyriadPlayoutCore6.Commands.ProcessorBase.SimpleNowPlayingItem))(result)
                Catch ex As Exception
                    ___BRDebug.ExitMethod2(DebugMode.WebApi, ex.Message)
                    Return New ObjectResult(Of List(Of MyriadPlayoutCore6.Commands.ProcessorBase.SimpleNowPlayingItem))(ex)
                End Try
            End If
        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Function GetShowInformation(Optional stationId As Integer = -1) As ObjectResult(Of ShowInformation)
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "GetShowInformation")
            Dim station = Commands.Processor.GetActiveStation(stationId)
            If (station Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
                Return New ObjectResult(Of ShowInformation)(Nothing, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            End If
            Dim nowPlaying = MyriadConnectionBase.GetStationCurrentInfo(station.StationInfo.StationId)
            If (nowPlaying Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "Now Playing information not found")
                Return New ObjectResult(Of ShowInformation)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NowPlayingInformationNotFoundText)
            End If
            Try
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "")
                ' The ShowInformation object held by the current info is returned as it is; it is
                ' not copied here.
                Return New ObjectResult(Of ShowInformation)(nowPlaying.ShowInformation)
            Catch ex As Exception
                ___BRDebug.ExitMethod2(DebugMode.WebApi, ex.Message)
                Return New ObjectResult(Of ShowInformation)(ex)
            End Try
        End Function

        <HttpPut>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function SetNowPlaying(stationId As Integer, items As List(Of MyriadPlayoutCore6.Commands.ProcessorBase.SimpleNowPlayingItem)) As Task(Of BooleanResult)
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetNowPlaying")
            Dim station = Commands.Processor.GetActiveStation(stationId)
            If (station Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
                Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            End If
            Dim nowPlaying = MyriadConnectionBase.GetStationCurrentInfo(station.StationInfo.StationId)
            If (nowPlaying Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "Now Playing information not found")
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NowPlayingInformationNotFoundText)
            End If
            Try
                With station
                    'Write Now Playing Information back to the database
                    Dim newLogItems As New LogItems
                    For Each item In items
                        ' A positive MediaId builds the item from that media through MyriadLog. A
                        ' MediaId of 0 or below, or a lookup that returns Nothing, falls back to a
                        ' blank LogItem that FillLogItem then fills. For example, [MediaId 1234,
                        ' MediaId 0] gives one looked-up item followed by one blank-based item.
                        Dim logItem = If(item.MediaId > 0, .MyriadLog.GetNewLogItemFromMediaId(item.MediaId), Nothing)
                        If (logItem Is Nothing) Then logItem = New LogItem
                        item.FillLogItem(logItem)
                        newLogItems.Add(logItem)
                    Next
                    If (newLogItems.Count > 0) Then
                        ' Only the first item gets its estimated start set to now; the later items
                        ' keep whatever FillLogItem gave them. An empty post skips this step and
                        ' just clears the list below.
                        newLogItems.First.EstimatedStartDateTimeUtc = DateTime.UtcNow
                    End If

                    ' Clearing and refilling under CurrentOcpLogItemsLock means other code that
                    ' takes this lock never sees the list in its emptied, half-replaced state.
                    SyncLock nowPlaying.CurrentOcpLogItemsLock
                        nowPlaying.CurrentOcpLogItems.Clear()
                        nowPlaying.CurrentOcpLogItems.AddItems(newLogItems)
                    End SyncLock

                    ' Runs after the lock is released and before any notification is sent. The
                    ' flag pair (True, False) is the reverse of the one SetShowInformation uses.
                    MyriadConnectionBase.SynchroniseStationCurrentInfo(.StationInfo.StationId, True, False, Nothing)

                    'Send an UpdateNowPlaying message to the station's Media Engine
                    .MediaEngine?.RemoteMediaEngineClient?.SetNowPlayingAsync(JsonConvert.SerializeObject(nowPlaying.GetCurrentOcpLogItems(True)))

                    'Send UpdateNowPlaying messages to Web Connections (Screen Displays etc)
                    .MyriadLog.WriteBillboardFileAsync(nowPlaying.GetCurrentOcpLogItems(True))
                    ' The media engine and billboard calls above are not awaited, so this method
                    ' does not wait for them; only the tasks collected here are awaited.
                    Dim updateTasks As New List(Of Task)
                    For Each Connection In .ExternalConnections
                        updateTasks.Add(Connection.SendCurrentAndNextLogItemsAsync())
                    Next
                    If (.SplitManager IsNot Nothing) Then
                        updateTasks.Add(.SplitManager.SendCurrentAndNextLogItemsAsync)
                    End If
                    ' If any connection or split task throws, the catch reports failure, although
                    ' the current items have already been replaced and synchronised by then.
                    If (updateTasks.Any) Then
                        Await Task.WhenAll(updateTasks)
                    End If
                End With

                ___BRDebug.ExitMethod2(DebugMode.WebApi, "")
                Return New BooleanResult(True)
            Catch ex As Exception
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "Failed to process new Now Playing items")
                Return New BooleanResult(False, ex)
            End Try
        End Function

        <HttpPut>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function SetShowInformation(stationId As Integer, newInfo As ShowInformation) As Task(Of BooleanResult)
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetShowInformation")
            Dim station = Commands.Processor.GetActiveStation(stationId)
            If (station Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
                Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            End If
            Dim nowPlaying = MyriadConnectionBase.GetStationCurrentInfo(station.StationInfo.StationId)
            If (nowPlaying Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "Now Playing information not found")
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NowPlayingInformationNotFoundText)
            End If
            Try
                With station
                    'Write Now Playing Information back to the database
                    With .Qae.QaeState
                        .CurrentHourShowReference = newInfo.Reference
                        .CurrentHourShowName = newInfo.ShowName
                        .CurrentHourShowTitle = newInfo.ShowTitle
                        .CurrentHourShowPresenters = newInfo.ShowPresenters
                    End With

                    With nowPlaying
                        .ShowInformation.Reference = newInfo.Reference
                        .ShowInformation.ShowName = newInfo.ShowName
                        .ShowInformation.ShowTitle = newInfo.ShowTitle
                        .ShowInformation.ShowPresenters = newInfo.ShowPresenters
                        ' In VB string comparison, Nothing > "" is False, so an empty or missing
                        ' user name keeps the existing value. Reference, ShowName, ShowTitle and
                        ' ShowPresenters are always overwritten, even with empty values.
                        If (newInfo.UserLoginName > "") Then .ShowInformation.UserLoginName = newInfo.UserLoginName
                        If (newInfo.UserFullName > "") Then .ShowInformation.UserFullName = newInfo.UserFullName
                    End With

                    ' The flag pair here (False, True) is the reverse of the one the now-playing
                    ' writers use.
                    MyriadConnectionBase.SynchroniseStationCurrentInfo(.StationInfo.StationId, False, True, Nothing)

                    'Send UpdateNowPlaying messages to Web Connections (Screen Displays etc)
                    Dim updateTasks As New List(Of Task)
                    ' Only show information goes out here; unlike the now-playing writers, there
                    ' is no media engine or billboard update.
                    For Each Connection In .ExternalConnections
                        updateTasks.Add(Connection.SendCurrentShowInfoAsync())
                    Next
                    If (.SplitManager IsNot Nothing) Then
                        updateTasks.Add(.SplitManager.SendCurrentShowInfoAsync)
                    End If
                    If (updateTasks.Any) Then
                        Await Task.WhenAll(updateTasks)
                    End If
                End With

                ___BRDebug.ExitMethod2(DebugMode.WebApi, "")
                Return New BooleanResult(True)
            Catch ex As Exception
                ' As with the other writers, a failure here can arrive after the Qae state and
                ' ShowInformation have already changed.
                ___BRDebug.ExitMethod2(DebugMode.WebApi, ex.Message)
                Return New BooleanResult(False, ex)
            End Try
        End Function

        <HttpGet>
        <Authorize>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function SetNowPlayingSimple(stationId As Integer, itemType As MyriadCore6.MyriadItemTypes, mediaId As Integer, Optional itemTitle As String = Nothing, Optional firstArtist As String = Nothing) As Task(Of BooleanResult)
            Dim dimensions As New Dictionary(Of String, String)
            dimensions.Add("stationId", stationId)
            dimensions.Add("itemType", itemType.ToString)
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", "SetNowPlayingSimple")
            ' Counts the call twice, once overall and once under a name made from the item type's
            ' ToString after a dot, so usage can be split by type.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", $"SetNowPlayingSimple.{itemType}")
            Dim station = Commands.Processor.GetActiveStation(stationId)
            If (station Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
                Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotFoundText)
            End If
            Dim nowPlaying = MyriadConnectionBase.GetStationCurrentInfo(station.StationInfo.StationId)
            If (nowPlaying Is Nothing) Then
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "Now Playing information not found")
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NowPlayingInformationNotFoundText)
            End If
            Try
                With station
                    'Write Now Playing Information back to the database
                    Dim logItem As LogItem = If(mediaId > 0, .MyriadLog.GetNewLogItemFromMediaId(mediaId), Nothing)
                    ' With no positive mediaId, or a failed lookup, the item starts blank; the
                    ' optional parameters below then fill it.
                    If (logItem Is Nothing) Then logItem = New LogItem
                    ' Nothing > "" is False, so an omitted title keeps the title from the media
                    ' lookup, or none at all for a blank item.
                    If (itemTitle > "") Then logItem.ItemTitle = itemTitle
                    ' In a single-line If, both statements after Then are conditional, so the
                    ' artists are cleared only when a replacement artist is given.
                    If (firstArtist > "") Then logItem.Artists.Clear() : logItem.AddArtist(0, firstArtist)
                    ' An itemType of 0 keeps the type that came from the lookup or from the new
                    ' LogItem.
                    If (itemType <> 0) Then logItem.ItemType = itemType
                    logItem.EstimatedStartDateTimeUtc = DateTime.UtcNow

                    SyncLock nowPlaying.CurrentOcpLogItemsLock
                        ' An empty list gains this item. Otherwise only index 0 is swapped: [A, B,
                        ' C] becomes [new, B, C], so the upcoming items survive.
                        If (nowPlaying.CurrentOcpLogItems.Count = 0) Then
                            nowPlaying.CurrentOcpLogItems.Add(logItem)
                        Else
                            nowPlaying.CurrentOcpLogItems(0) = logItem
                        End If
                    End SyncLock

                    ' The same synchronise-then-notify sequence as SetNowPlaying, so both routes
                    ' leave the station and its connections in the same state.
                    MyriadConnectionBase.SynchroniseStationCurrentInfo(.StationInfo.StationId, True, False, Nothing)

                    'Send an UpdateNowPlaying message to the station's Media Engine
                    .MediaEngine?.RemoteMediaEngineClient?.SetNowPlayingAsync(JsonConvert.SerializeObject(nowPlaying.GetCurrentOcpLogItems(True)))

                    'Send UpdateNowPlaying messages to Web Connections (Screen Displays etc)
                    .MyriadLog.WriteBillboardFileAsync(nowPlaying.GetCurrentOcpLogItems(True))
                    ' As in SetNowPlaying, only the connection and split manager tasks are
                    ' awaited, and a failure among them reports False after the list has already
                    ' changed.
                    Dim updateTasks As New List(Of Task)
                    For Each Connection In .ExternalConnections
                        updateTasks.Add(Connection.SendCurrentAndNextLogItemsAsync())
                    Next
                    If (.SplitManager IsNot Nothing) Then
                        updateTasks.Add(.SplitManager.SendCurrentAndNextLogItemsAsync)
                    End If
                    If (updateTasks.Any) Then
                        Await Task.WhenAll(updateTasks)
                    End If
                End With

                ___BRDebug.ExitMethod2(DebugMode.WebApi, "")
                Return New BooleanResult(True)
            Catch ex As Exception
                ' This message is written to the debug log instead of ex.Message; the exception
                ' itself still goes back in the result.
                ___BRDebug.ExitMethod2(DebugMode.WebApi, "Failed to process new Now Playing string")
                Return New BooleanResult(False, ex)
            End Try
        End Function

    End Class
End Namespace
