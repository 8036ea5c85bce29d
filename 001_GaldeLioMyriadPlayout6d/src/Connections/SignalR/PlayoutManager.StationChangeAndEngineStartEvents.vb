Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager


    ''' <summary>
    ''' Every failure comes back as an ObjectResult holding Nothing plus a message; only a resolved,
    ''' open station whose code has not expired yields a value.
    ''' </summary>
    Public Async Function StationGetSelectedEnablerCodeInfo() As Task(Of ObjectResult(Of StationEnablerCodeInfo)) _
        Implements IPlayoutManager.StationGetSelectedEnablerCodeInfo
        If Not IsAuthenticated() Then Return New ObjectResult(Of StationEnablerCodeInfo)(Nothing, GeneralResources.NotAuthenticatedText)
        ' The null-conditional covers My.Application being Nothing, which happens when the current
        ' WPF application is not this program's Application class.
        If My.Application?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of StationEnablerCodeInfo)(Nothing, DatabaseResources.NoDatabaseOpenText)
        Dim stationId = GetSelectedStationId()
        BRDebug.Append($"Resolved SelectedStationId: '{stationId}'")
        ' A negative id means no station is selected for this caller, so the first active station
        ' is used instead. With no active stations, FirstOrDefault gives 0, and the TryGetValue
        ' below then fails with StationNotOpenText unless station 0 is open.
        If stationId < 0 Then stationId = My.Application.ActiveStations.Keys.FirstOrDefault
        Dim stationExists As ActiveStationInfo = Nothing
        If Not My.Application.ActiveStations.TryGetValue(stationId, stationExists) Then Return New ObjectResult(Of StationEnablerCodeInfo)(Nothing, DatabaseResources.StationNotOpenText)
        Dim enablerCode = Await My.Application.MyriadDatabase.ReadStationEnablerCodeAsync(stationId, False, False, True)

        ' If no enabler code is found, enablerCode?.HasExpired is Nothing and If treats it as
        ' False. The method then succeeds with a Nothing value, and only a code that exists and
        ' has expired is refused.
        If enablerCode?.HasExpired Then Return New ObjectResult(Of StationEnablerCodeInfo)(Nothing, PlayoutStringResources.StationEnablerHasExpiredText)
        Return New ObjectResult(Of StationEnablerCodeInfo)(enablerCode)
    End Function


    ''' <summary>
    ''' Returns True without reopening when the station is already active. It refuses in
    ''' multi-station mode, where stations are not switched one for another.
    ''' </summary>
    Public Async Function ChangeStation(stationId As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.ChangeStation
        BRDebug.EnterMethod($"newStation: {stationId}")
        If Not IsAuthenticated() Then
            BRDebug.ExitMethod(GeneralResources.NotAuthenticatedText)
            Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
        End If
        If My.Application.PlayoutSettings.MultiStationEnabled Then
            BRDebug.ExitMethod("Not Allowed in MultiStationEnabled mode")
            Return New BooleanResult(False, PlayoutStringResources.NotAllowedInMultistationModeText)
        End If
        If My.Application.ActiveStations.ContainsKey(stationId) Then
            BRDebug.ExitMethod("Already on that station")
            Return New BooleanResult(True)
        End If

        ' Dispatcher.Invoke runs the lambda on the dispatcher thread and hands back its Task(Of
        ' Boolean) once the lambda first awaits. The outer Await then waits for OpenStation to
        ' finish and takes its Boolean.
        Dim result = Await My.Application.Dispatcher.Invoke(Async Function() As Task(Of Boolean)

                                                                Return Await OpenStation(stationId)

                                                            End Function)
        BRDebug.ExitMethod()
        Return New BooleanResult(result)
    End Function


    ''' <summary>
    ''' The checks run in a fixed order: authentication, station, enabler code, the caller's
    ''' licence, engine, player cache, and finally group membership. The first one that fails ends
    ''' the call with its own message.
    ''' </summary>
    Public Overrides Async Function MediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.MediaEngineStartEvents
        BRDebug.EnterMethod()
        If Not IsAuthenticated() Then
            BRDebug.ExitMethod(GeneralResources.NotAuthenticatedText)
            Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
        End If
        Dim stationId = GetSelectedStationId()
        BRDebug.Append($"Resolved SelectedStationId: '{stationId}'")
        Dim engine = GetMyMediaEngine()
        Dim stationForEngine As ActiveStationInfo = Nothing
        ' With no station selected, the first active station's info is taken. If none is active,
        ' it stays Nothing and is rejected just below.
        If stationId < 0 Then
            stationForEngine = My.Application.ActiveStations.Values.FirstOrDefault
        Else
            If Not My.Application.ActiveStations.TryGetValue(stationId, stationForEngine) Then
                BRDebug.ExitMethod(DatabaseResources.StationNotFoundText)
                Return New BooleanResult(False, String.Format(PlayoutStringResources.StationNotFound0Text, stationId))
            End If
        End If
        If (stationForEngine Is Nothing) Then
            BRDebug.ExitMethod("Station not opened")
            Return New BooleanResult(False, String.Format(PlayoutStringResources.Station0NotOpenedText, stationId))
        End If
        BRDebug.Append($"Resolved Station :{stationForEngine.ToString}")

        ' The code is read by the resolved StationInfo's id rather than by stationId, so this
        ' still works when stationId was negative.
        Dim enablerCodeInfo = Await My.Application.MyriadDatabase.ReadStationEnablerCodeAsync(stationForEngine.StationInfo.StationId, False, False, True)
        If (enablerCodeInfo Is Nothing) Then
            BRDebug.ExitMethod("Station does not have a Station Enabler Code")
            Return New BooleanResult(False, String.Format(PlayoutStringResources.Station0DoesNotHaveStationEnablerCodeText, stationId))
        End If

        Try
            ' ApplicationType is per-connection state that the client sets. Any exception while
            ' reading or converting it is treated as the client not having reported its type.
            Select Case CType(Me.Clients.CallerState.ApplicationType, ClientApplicationTypeEnum)
                ' None is held to the same rule as Playout Remote Pro. Application types not
                ' listed here pass with no feature check.
                Case ClientApplicationTypeEnum.None, ClientApplicationTypeEnum.MyriadPlayoutRemotePro
                    If Not enablerCodeInfo.PlayoutRemotePro Then
                        BRDebug.ExitMethod("Station does not have Playout Remote Pro features enabled")
                        Return New BooleanResult(False, String.Format(PlayoutStringResources.Station0DoesNotDoesNotHavePlayoutRemoteProFeaturesEnabledText, stationId))
                    End If
                Case ClientApplicationTypeEnum.MyriadPlayoutAnywhere, ClientApplicationTypeEnum.MyriadPlayoutAnywhereDisplay
                    ' Either of the two Anywhere flags is enough. For example, AnywherePlus alone
                    ' lets an Anywhere display connect.
                    If Not enablerCodeInfo.AnywherePro AndAlso Not enablerCodeInfo.AnywherePlus Then
                        BRDebug.ExitMethod("Station does not have Anywhere Pro features enabled")
                        Return New BooleanResult(False, String.Format(PlayoutStringResources.Station0DoesNotDoesNotHaveAnywhereProFeaturesEnabledText, stationId))
                    End If
            End Select
        Catch ex As Exception
            BRDebug.ExitMethod("Application has not reported it's ApplicationType")
            Return New BooleanResult(False, PlayoutStringResources.ConnectingApplicationHasNotReportedItsApplicationTypeText)
        End Try

        ' The engine is checked after the licence checks, so an unlicensed station gets the
        ' licence message even when no engine exists.
        If engine Is Nothing Then
            BRDebug.ExitMethod("No media engine found")
            Return New BooleanResult(False, String.Format(PlayoutStringResources.NoMediaEngineFoundForStation0Text, stationId))
        End If
        BRDebug.Append($"Resolved MediaEngine type:{engine.PlayersType}")

        'The Playout Server holds a cache of MediaPlayerHost objects for each known station and MediaPlayer
        'This will manually add new entries (if required) to the list since the script should
        '--- assign a single MediaEngineHost object to each registered SignalR connection
        '--- keep a registry of every open StationId/MediaPlayerId pair so that the MediaCommand Recipient 
        '------ will have a valid client if it needs to respond to certain player commands

        Try
            ' The cache is filled only when it holds no entry at all for this station. If any
            ' player of station 3 is already cached, players added to the engine later are not
            ' added here. Two players with the same Reference would make Add throw, and that is
            ' reported through the Catch.
            Dim mediaPlayerHostCache = My.Application.SharedWebServiceHost.MediaPlayerHostCache
            If Not mediaPlayerHostCache.Any(Function(x) x.Key.Item1 = stationId) Then
                For Each player In engine.MediaPlayers.Players.Values
                    Dim mediaPlayerHost = New MediaPlayerHost(Of PlayoutManager)(stationId, player)
                    mediaPlayerHostCache.Add(New Tuple(Of Integer, Integer)(stationId, player.Reference), mediaPlayerHost)
                Next
            End If
        Catch ex As Exception
            Dim message = BRDebug.ReportError("checking the MediaPlayerHost Cache for players", ex, True, False)
            BRDebug.ExitMethod("Failed: " & message)
            Return New BooleanResult(False, String.Format(PlayoutStringResources.ValueForStation1Text, message, stationId))
        End Try

        Try

            ' The caller always joins the station's normal media-engine group. With
            ' rapidPositionUpdates it also joins the rapid group, so it belongs to both.
            Await Me.Groups.Add(Me.Context.ConnectionId, SharedFn.GetMediaEngineGroupName(stationId, False))
            If rapidPositionUpdates Then
                Await Me.Groups.Add(Me.Context.ConnectionId, SharedFn.GetMediaEngineGroupName(stationId, True))
            End If

            BRDebug.ExitMethod()
            Return New BooleanResult(True)
        Catch ex As Exception

            BRDebug.ExitMethod("Failed " & ex.Message)
            Return New BooleanResult(False, ex)
        End Try

    End Function


End Class
End Namespace
