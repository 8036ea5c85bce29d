Imports System.Threading.Tasks
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadDatabaseCore6

Namespace Connections.SignalR

    ''' <remarks>In SignalR (2.0) Hub classes are not thread safe. Call methods on the Clients object instead.</remarks>
    Partial Public Class PlayoutManager
        Inherits EngineManagerBase(Of MyriadPlayoutCore6.Connections.SignalR.IPlayoutManagerCallback)
        Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager

        ''' <summary>
        ''' The initializer runs for each hub instance, and SignalR creates a new hub instance for
        ''' every invocation, so each call gets its own watcher over that short-lived instance.
        ''' </summary>
        Private ReadOnly Property MetricsWatcher As GaldeLio.Common6.Metrics.ObjectWatcher = New GaldeLio.Common6.Metrics.ObjectWatcher(Me)

        ''' <summary>
        ''' Hub instances do not outlive a call, so split players are kept in a Shared map keyed by
        ''' connection id. It is concurrent because calls from different connections arrive on
        ''' different threads. Entries are taken out again only through RemoveSplitPlayer when the
        ''' connection disconnects.
        ''' </summary>
        Private Shared ReadOnly SplitPlayers As New Concurrent.ConcurrentDictionary(Of String, MyriadPlayoutCore6.Splits.RemoteSplitPlayer)

        ''' <summary>The connections signed in through Authenticate, kept here: a client sends its caller state itself.</summary>
        Private Shared ReadOnly AuthenticatedConnections As New Concurrent.ConcurrentDictionary(Of String, Boolean)

        ''' <remarks>Use connection.connectionId to correlate connections. If you have multiple connections for the same user or you want the ability to 
        ''' push information to a specific user you need to map the connectionIds to their associated app security. i.e. create a connection manager that 
        ''' stores this information appropriately. This will usually be done feathered through the OnConnected() events (from the client you can use 
        ''' Context.Request... to pass in suitable security information, e.g. a User ticket authorisation that can be verified</remarks>
        Public Overrides Function OnConnected() As System.Threading.Tasks.Task
            ' Nothing is recorded here, so a new connection is unauthenticated until its id
            ' appears in AuthenticatedConnections.
            Return MyBase.OnConnected()
        End Function

        ''' <remarks>There is no guarantee that this call finishes before a Reconnected() event.</remarks>
        Public Overrides Function OnDisconnected(stopCalled As Boolean) As System.Threading.Tasks.Task
            ' Every cleanup step sits inside this Try so that a failure in any of them still lets
            ' the base OnDisconnected below run.
            Try
                Dim connectionId As String = Context.ConnectionId

                ' Nothing is passed for the removed value because only the removal matters.
                ' TryRemove just returns False for a connection that never authenticated, so no
                ' check is needed first.
                Call AuthenticatedConnections.TryRemove(connectionId, Nothing)
                Call My.Application.SharedWebServiceHost.RemoveConnection(connectionId)

                'Tidy up splits
                For Each activeStation In My.Application.ActiveStations.Values
                    ' Only the concrete SplitManager type exposes the slave and controller lookups
                    ' used below. Stations whose SplitManager is Nothing or another implementation
                    ' are skipped.
                    If TypeOf activeStation.SplitManager Is MyriadPlayoutCore6.Splits.SplitManager Then

                        With CType(activeStation.SplitManager, MyriadPlayoutCore6.Splits.SplitManager)

                            'If the connection was a slave, then remove it.
                            Dim splitPlayer = .GetRemoteSlaveByContextId(Context.ConnectionId)
                            ' A connection that was registered as a remote slave of this station's
                            ' split manager is taken out of its splits. The loop continues, so the
                            ' same connection is checked against every active station.
                            If splitPlayer IsNot Nothing Then .RemoveSplit(splitPlayer)

                            'If the connection was the controller, then stop it.
                            If .IsConnectionController(connectionId) Then
                                ' The controller reference is cleared before the release is
                                ' started. ReleaseConnectionAsync's returned task is not awaited,
                                ' so OnDisconnected carries on at once, and anything that fails
                                ' later inside that task is not caught by this Try.
                                .SplitController = Nothing
                                Call .ReleaseConnectionAsync(OnAirControl.ReleaseReasonEnum.ConnectionReleased)
                            End If

                        End With

                    End If
                Next

                ' This runs after the station loop so that the shared SplitPlayers entry for this
                ' connection is dropped even if no station's split manager knew the connection.
                RemoveSplitPlayer(Context.ConnectionId)

            Catch ex As Exception
                'Don't let this get into the webserver
            End Try

            ' This is reached whether or not the cleanup threw, so the base class always sees the
            ' disconnect.
            Return MyBase.OnDisconnected(stopCalled)
        End Function

        ''' <summary>
        ''' Detaches the split player registered for a connection from the shared map and from this
        ''' hub's handlers.
        ''' </summary>
        Private Sub RemoveSplitPlayer(connectionId As String)
            ' A blank id cannot be a key in SplitPlayers, so the lookup is skipped for it.
            If Not String.IsNullOrWhiteSpace(connectionId) Then
                Dim splitPlayer As MyriadPlayoutCore6.Splits.RemoteSplitPlayer = Nothing
                ' TryRemove is atomic, so if two disconnect paths race for the same id only one
                ' gets the player and unsubscribes it. The other finds nothing and does no work.
                If PlayoutManager.SplitPlayers.TryRemove(connectionId, splitPlayer) Then
                    ' All five events are unsubscribed so the removed player no longer raises
                    ' actions, now-playing, show or social messages into the hub handlers.
                    RemoveHandler splitPlayer.SendSplitGroupAction, AddressOf HandleSendSplitGroupAction
                    RemoveHandler splitPlayer.SendSplitBreakAction, AddressOf HandleSendSplitBreakAction
                    RemoveHandler splitPlayer.SendNowPlayingInformation, AddressOf HandleSendSplitNowPlayingInformation
                    RemoveHandler splitPlayer.SendCurrentShowInformation, AddressOf HandleSendCurrentShowInformation
                    RemoveHandler splitPlayer.SendSocialMessage, AddressOf HandleSendSocialMessage
                End If
            End If
        End Sub

        Public Overrides Function OnReconnected() As System.Threading.Tasks.Task
            Try
                Dim connectionId As String = Context.ConnectionId
            Catch ex As Exception
                'Don't let this get into the webserver
            End Try

            Return MyBase.OnReconnected()
        End Function

        ''' <summary>
        ''' Caller state travels with the client and comes back on each later call from that
        ''' connection. The selection therefore belongs to one connection and is not kept in any
        ''' server-side store.
        ''' </summary>
        Private Sub SetSelectedStationId(stationId As Integer)
            Me.Clients.CallerState.SelectedStationId = stationId
        End Sub

        ''' <summary>
        ''' Return SelectedStationId
        ''' </summary>
        ''' <returns>Return station id</returns>
        ''' <remarks>Returns -1 if SelectedStationId not yet set</remarks>
        Private Function GetSelectedStationId() As Integer

            ' The value reads as Nothing until StationSelect or
            ' StationSelectBySplitExternalReference has stored one on this connection.
            Dim value As Object = Me.Clients.CallerState.SelectedStationId
            If value Is Nothing Then
                Return -1
            Else
                ' Val parses leniently and the Double it returns is narrowed to Integer. For
                ' example "3" gives 3, but a non-numeric value gives 0, not -1, so it will not
                ' trigger the unset fallback in callers.
                Return Val(value)
            End If

        End Function

        ''' <summary>
        ''' Gives the active station for this connection, or Nothing when no station matches.
        ''' </summary>
        Private Function GetSelectedStation() As ActiveStationInfo

            Dim stationId As Integer = GetSelectedStationId()
            If stationId < 0 Then
                ' With no selection, or a negative "shared" one, the first key the ActiveStations
                ' collection enumerates is used. If no stations are active, FirstOrDefault gives
                ' 0.
                stationId = My.Application.ActiveStations.Keys.FirstOrDefault
            End If

            Dim activeStation As ActiveStationInfo = Nothing
            ' The result of TryGetValue is ignored on purpose. On a miss, activeStation stays
            ' Nothing and that is what the caller receives.
            Call My.Application.ActiveStations.TryGetValue(stationId, activeStation)

            Return activeStation

        End Function

        Public Function StationSelect(stationId As Integer) As GaldeLio.Common6.BooleanResult Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.StationSelect

            Call ___BRDebug.EnterMethod2(DebugMode.MyriadRemoteWebservice, String.Format("stationId: {0}", stationId))

            ' Negative ids are stored without any check and answer success. Later reads treat them
            ' as unset, so they fall back to the first active station or to the application-wide
            ' media engine.
            If stationId < 0 Then
                Call Me.SetSelectedStationId(stationId)
                Call ___BRDebug.ExitMethod2(DebugMode.MyriadRemoteWebservice, "Shared")
                Return New GaldeLio.Common6.BooleanResult(True)
            End If

            Dim activeStation As ActiveStationInfo = Nothing
            ' Only an id that is currently active is stored. On failure the earlier selection for
            ' this connection is left as it was.
            If My.Application.ActiveStations.TryGetValue(stationId, activeStation) Then
                Call Me.SetSelectedStationId(stationId)

                Call ___BRDebug.ExitMethod2(DebugMode.MyriadRemoteWebservice, "found station")
                Return New GaldeLio.Common6.BooleanResult(True)
            Else
                Call ___BRDebug.ExitMethod2(DebugMode.MyriadRemoteWebservice, My.Resources.DatabaseResources.StationNotFoundText)
                Return New GaldeLio.Common6.BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.StationNotFound0Text, stationId))
            End If

        End Function

        Public Function StationSelectBySplitExternalReference(externalReference As String) As GaldeLio.Common6.BooleanResult Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.StationSelectBySplitExternalReference

            Call ___BRDebug.EnterMethod2(DebugMode.MyriadRemoteWebservice, String.Format("externalReference: {0}", externalReference))

            If String.IsNullOrWhiteSpace(externalReference) Then
                Call ___BRDebug.ExitMethod2(DebugMode.MyriadRemoteWebservice, "No external reference")
                Return New GaldeLio.Common6.BooleanResult(False, My.Resources.PlayoutStringResources.NoSplitExternalReferenceSuppliedText)
            End If

            ' Stations are tried in ascending StationType order, and the first one that either has
            ' no SplitManager or whose split reference equals the argument wins. For example, with
            ' A (type 0, no split manager) and B (type 1, reference "X"), asking for "X" selects A
            ' because it comes first and has no manager.
            Dim activeStation = My.Application.ActiveStations _
                    .OrderBy(Function(s) s.Value.StationInfo.StationType) _
                    .Where(Function(s) s.Value.SplitManager Is Nothing OrElse s.Value.SplitManager.SplitStationExternalReference = externalReference) _
                    .Select(Function(s) s.Value).FirstOrDefault
            If activeStation IsNot Nothing Then
                ' The station's own id is stored, so later calls resolve this connection exactly
                ' as if StationSelect had been called with that id.
                Call Me.SetSelectedStationId(activeStation.StationInfo.StationId)
                Call ___BRDebug.ExitMethod2(DebugMode.MyriadRemoteWebservice, "found station")
                Return New GaldeLio.Common6.BooleanResult(True)
            Else
                Call ___BRDebug.ExitMethod2(DebugMode.MyriadRemoteWebservice, My.Resources.DatabaseResources.StationNotFoundText)
                Return New GaldeLio.Common6.BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.StationNotFoundByReference0Text, externalReference))
            End If

        End Function

        ''' <summary>
        ''' Replaces method in MyriadHubBase so that we don't connect to a user
        ''' </summary>
        Public Overrides Function IsAuthenticated() As Boolean
            'No need to connect to a MyriadUser connection
            Return AuthenticatedConnections.ContainsKey(Context.ConnectionId)
        End Function

        ''' <summary>
        ''' Replaces method in MyriadHubBase so that we don't connect to a user
        ''' </summary>
        Public Function GetCurrentUser() As GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.MyriadUser)
            ' The user comes from the shared web service host, not from this connection, so every
            ' authenticated connection gets the same CurrentUser.
            If Not IsAuthenticated() Then Return New GaldeLio.Common6.ObjectResult(Of MyriadUser)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)

            Return New GaldeLio.Common6.ObjectResult(Of MyriadUser)(My.Application.SharedWebServiceHost.CurrentUser)
        End Function

        Public Overrides Function GetProfileName() As Common6.StringResult
            If Not IsAuthenticated() Then Return New GaldeLio.Common6.StringResult(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)

            ' The null-conditional chain gives a result holding Nothing, not an exception, when
            ' the application or its shared settings are absent.
            Return New GaldeLio.Common6.StringResult(My.Application?.SharedSettings?.ProfileName)
        End Function

        Public Function GetSettings() As GaldeLio.Common6.ObjectResult(Of MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.Settings) Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.GetSettings
            If Not IsAuthenticated() Then Return New GaldeLio.Common6.ObjectResult(Of MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.Settings)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)

            ' ProfileName and Guid are read through null-conditionals and become Nothing when
            ' their settings objects are missing. ForceQaeMode is read directly.
            Dim settingsResult As New MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.Settings With {
                .ProfileName = My.Application?.SharedSettings?.ProfileName,
                .Guid = My.Application?.PlayoutSettings?.Guid,
                .ForceQaeMode = My.Application.PlayoutSettings.Qae.ForceQaeMode
                }

            With My.Application
                settingsResult.OnAirControlSettings = My.Application?.PlayoutSettings?.OnAirControl
                ' Comparing to True makes a Nothing from the chain count as false.
                ' MultiStationMode is then left at its default and is never set to False
                ' explicitly.
                If My.Application?.PlayoutSettings?.MultiStationEnabled = True Then settingsResult.MultiStationMode = True
                ' Engine details are filled only when an application-wide engine exists. This is
                ' the application's engine, not the per-station one that GetMyMediaEngine may
                ' resolve.
                If My.Application?.MediaEngine IsNot Nothing Then
                    With My.Application?.MediaEngine
                        settingsResult.MediaEnginePlayersType = .PlayersType
                        settingsResult.MediaEngineInstanceGuid = .InstanceGuid
                    End With
                End If
            End With

            Return New GaldeLio.Common6.ObjectResult(Of MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.Settings)(settingsResult)
        End Function

        Public Function DatabaseGetDescription() As GaldeLio.Common6.ObjectResult(Of GaldeLio.Common6.DatabaseDescription) Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.DatabaseGetDescription
            If Not IsAuthenticated() Then Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.Common6.DatabaseDescription)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)

            If My.Application?.MyriadDatabase Is Nothing Then Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.Common6.DatabaseDescription)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)

            Dim databaseDescription = CType(My.Application.MyriadDatabase, MyriadDatabaseCore6.MyriadDatabaseBase).DatabaseDescription.GetCopy 'Need copy so we don't overwrite dbConnect
            ' DBConnect is emptied on the copy only, so the returned description carries no
            ' connection string while the application's own description keeps it.
            databaseDescription.DBConnect = ""
            Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.Common6.DatabaseDescription)(databaseDescription)
        End Function

        Public Function DatabaseGetSettings() As GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.DatabaseSettings) Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.DatabaseGetSettings
            If Not IsAuthenticated() Then Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.DatabaseSettings)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)

            If My.Application?.MyriadDatabase Is Nothing Then Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.DatabaseSettings)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)

            ' The settings object held by the open database is returned as it is, with no copy or
            ' blanking like DatabaseGetDescription applies.
            Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.DatabaseSettings)(CType(My.Application.MyriadDatabase, MyriadDatabaseCore6.MyriadDatabaseBase).DatabaseSettings)
        End Function

        Public Function StationGetSelectedInformation() As GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.StationInfo) Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.StationGetSelectedInformation
            If Not IsAuthenticated() Then Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.StationInfo)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)

            If My.Application?.MyriadDatabase Is Nothing Then Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.StationInfo)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)

            ' The station is resolved the same way as GetSelectedStation: an unset or negative id
            ' falls back to the first active key, or to 0 when none are active.
            Dim stationId As Integer = GetSelectedStationId()
            Call ___BRDebug.Append(String.Format("Resolved SelectedStationId: '{0}'", stationId), DebugMode.MyriadRemoteWebservice)
            If stationId < 0 Then stationId = My.Application.ActiveStations.Keys.FirstOrDefault
            Dim activeStation As ActiveStationInfo = Nothing
            ' An id that is not an active station gives StationNotOpen here, unlike
            ' StationSelect's StationNotFound.
            If Not My.Application.ActiveStations.TryGetValue(stationId, activeStation) Then Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.StationInfo)(Nothing, My.Resources.DatabaseResources.StationNotOpenText)

            Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.StationInfo)(activeStation?.StationInfo)
        End Function

        Public Function StationGetSelectedSettings() As GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.StationSettings) Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.StationGetSelectedSettings
            If Not IsAuthenticated() Then Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.StationSettings)(Nothing, My.Resources.GeneralResources.NotAuthenticatedText)

            If My.Application?.MyriadDatabase Is Nothing Then Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.StationSettings)(Nothing, My.Resources.DatabaseResources.NoDatabaseOpenText)

            Dim stationId As Integer = GetSelectedStationId()
            Call ___BRDebug.Append(String.Format("Resolved SelectedStationId: '{0}'", stationId), DebugMode.MyriadRemoteWebservice)
            If stationId < 0 Then stationId = My.Application.ActiveStations.Keys.FirstOrDefault
            ' Settings are read from the database by id, so this can succeed for a station that is
            ' not active. With no active stations it looks up id 0.
            Dim stationSettings = My.Application.MyriadDatabase.GetStationSettings(stationId, True)
            If stationSettings Is Nothing Then Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.StationSettings)(Nothing, My.Resources.DatabaseResources.StationNotFoundText)

            Return New GaldeLio.Common6.ObjectResult(Of GaldeLio.MyriadDatabaseCore6.StationSettings)(stationSettings)
        End Function

        ''' <summary>
        ''' There is no first-station fallback here. An unset or negative selection maps to the
        ''' application-wide engine, while a stored id that is no longer active gives Nothing. For
        ''' example -1 uses My.Application.MediaEngine, and 4 with station 4 closed gives Nothing.
        ''' </summary>
        Protected Overrides Function GetMyMediaEngine() As GaldeLio.MyriadMediaEngineCore6.MediaEngine
            Dim stationId As Integer = GetSelectedStationId()
            If stationId < 0 Then
                Return My.Application?.MediaEngine
            Else
                Dim activeStation As ActiveStationInfo = Nothing
                If My.Application.ActiveStations.TryGetValue(stationId, activeStation) Then
                    Return activeStation.MediaEngine
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' The player is found in the host's cache by the pair (station id, player reference), and
        ''' Tuple compares by value. The raw selection is used with no fallback, so an unset
        ''' connection asking for player 2 looks up (-1, 2).
        ''' </summary>
        Protected Overrides Function GetMyMediaPlayer(playerReference As Integer) As GaldeLio.MyriadMediaEngineCore6.MediaPlayerBase
            Dim stationId As Integer = GetSelectedStationId()
            Call ___BRDebug.Append(String.Format("Resolved SelectedStationId: '{0}'", stationId), DebugMode.MyriadMediaPlayerSignalR)
            Dim host As GaldeLio.MyriadMediaEngineCore6.Connections.SignalR.MediaPlayerHost(Of PlayoutManager) = Nothing
            If My.Application.SharedWebServiceHost.MediaPlayerHostCache.TryGetValue(New Tuple(Of Integer, Integer)(stationId, playerReference), host) Then
                Return host?.MediaPlayer
            Else
                Return Nothing
            End If
        End Function

    End Class

End Namespace
