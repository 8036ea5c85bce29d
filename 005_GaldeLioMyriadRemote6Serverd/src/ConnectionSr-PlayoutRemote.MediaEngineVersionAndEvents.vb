' Relays playout-manager requests from a remote client connected to this SignalR hub on to the
' playout location that client has opened. Each relaying method first finds the caller's remote
' connection from the hub's connection id and records that a message arrived. It then checks, in
' order, that a playout client exists, that it is connected and, where the media engine is needed,
' that its remote media players are available. Version and encoder-state requests are forwarded by
' name through the playout client's hub proxy, while closing a player calls the remote player
' object directly. Failures come back as result objects carrying a message or exception rather
' than as thrown errors, and the whole section compiles only when PLAYOUT is 1.
#If (PLAYOUT = 1) Then

Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.CoreClasses
Imports GaldeLio.MyriadCore6.Classes
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AudioManager
Imports GaldeLio.MyriadDatabaseCore6.Functions
Imports GaldeLio.MyriadDatabaseCore6.PlayoutManagement
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.AppLogItemStruct
Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.Services
Imports GaldeLio.MyriadPublicData
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.DataClasses
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR
#End If

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements ICredentialsSr
    Implements IDatabaseSr
    Implements IFavouritesSr
    Implements INewsSr
    Implements INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements IStationSr
    Implements ITasksSr
    Implements IConnectionSr
    Implements IDirectorySr
    Implements IImporterGroupsSr
    Implements ILogSr
    Implements IMediaSr
    Implements IScheduleSr
    Implements ISecuritySr

#If (PLAYOUT = 1) Then

    ''' <summary>
    ''' Returns the version reported by the playout location itself, or an empty result with a
    ''' reason when the caller has no usable playout connection.
    ''' </summary>
    Public Async Function GetApplicationVersion() As Task(Of ObjectResult(Of ApplicationVersion)) Implements IPlayoutManager.GetApplicationVersion
#If (DEBUG = 1) Then
        ___BRDebug.EnterMethod2()
#End If

        Try

            ' Context.ConnectionId is the SignalR id of the calling client and keys its per-client
            ' state, so every later check concerns that caller's own playout link. If the lookup
            ' throws or yields Nothing, the exception from this line or the next falls to the
            ' outer handler.
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            ' Checked before IsConnected so that reading the connected state never dereferences a
            ' missing client.
            If remoteConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New ObjectResult(Of ApplicationVersion)(Nothing, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            If Not remoteConnection.PlayoutRemoteManagerClient.IsConnected Then
                Return New ObjectResult(Of ApplicationVersion)(Nothing, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If

            Try
                ' The method name is matched as a string on the playout side, so renaming either
                ' end breaks the call at run time rather than at compile time. The awaited result
                ' is passed back unchanged.
                Return Await remoteConnection.PlayoutRemoteManagerClient.HubProxy.Invoke(Of ObjectResult(Of ApplicationVersion))("GetApplicationVersion")
            Catch ex As Exception

                ' Errors from the remote call are reported and returned here with the exception,
                ' so they never reach the outer couldn't-find-connection handler.
                ___BRDebug.ReportError("Requesting the Playout Application Version", ex, True)

                Return New ObjectResult(Of ApplicationVersion)(ex)

            End Try

        Catch ex As Exception

            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

            Return New ObjectResult(Of ApplicationVersion)(ex)

        Finally

#If (DEBUG = 1) Then
            ' Runs on every return path, pairing the EnterMethod2 call in debug builds.
            ___BRDebug.ExitMethod2()
#End If

        End Try


    End Function

    ''' <summary>
    ''' Uses the same relay pattern as GetApplicationVersion, with an extra media engine check
    ''' before asking the playout location for its encoders' state.
    ''' </summary>
    Public Async Function GetMediaEngineEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String))) Implements IPlayoutManager.GetMediaEngineEncodersStateAsync
#If (DEBUG = 1) Then
        ___BRDebug.EnterMethod2()
#End If

        Try

            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New ObjectResult(Of List(Of String))(Nothing, "The connection to the Playout location has not been opened")
            End If

            If Not remoteConnection.PlayoutRemoteManagerClient.IsConnected Then
                Return New ObjectResult(Of List(Of String))(Nothing,
                                                            "Not currently connected to the Playout location")
            End If

            ' The null-conditional operator makes this single test cover both a missing
            ' MediaEngineRemote and a missing player collection.
            If remoteConnection.PlayoutRemoteManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
                Return New ObjectResult(Of List(Of String))(Nothing,
                                                            "Not currently connected to the Playout location's Media Engine")
            End If

            Try
                Return Await remoteConnection.PlayoutRemoteManagerClient.HubProxy.Invoke(Of ObjectResult(Of List(Of String)))("GetMediaEngineEncodersStateAsync")
            Catch ex As Exception

                ___BRDebug.ReportError("Requesting the Media Engine Encoders State", ex, True)

                Return New ObjectResult(Of List(Of String))(ex)

            End Try

        Catch ex As Exception

            ___BRDebug.ReportError(Nothing, "couldn't find connection", ex, True, False)

            Return New ObjectResult(Of List(Of String))(ex)

        Finally

#If (DEBUG = 1) Then
            ___BRDebug.ExitMethod2()
#End If

        End Try

    End Function

    Public Async Function MediaEngineStartEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.MediaEngineStartEvents

        Await Task.CompletedTask

        Return New BooleanResult(True)

    End Function

    Public Async Function MediaEngineStopEvents(rapidPositionUpdates As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.MediaEngineStopEvents
        Await Task.CompletedTask

        Return New BooleanResult(False)

    End Function

    ''' <summary>
    ''' Closes one player on the playout location's media engine by calling the remote player object
    ''' directly, and logs the outcome at trace level.
    ''' </summary>
    Public Async Function ClosePlayerAsync(playerReference As Integer, actionSource As PlayerEventArgs.ActionSourceEnum) As Task(Of BooleanResult) Implements IPlayoutManager.ClosePlayerAsync
#If (DEBUG = 1) Then
        ___BRDebug.EnterMethod2()

#End If
        Try
            Dim remoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            remoteConnection.UpdateMessageReceivedDate()

            If remoteConnection.PlayoutRemoteManagerClient Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            End If

            If Not remoteConnection.PlayoutRemoteManagerClient.IsConnected Then
                Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            End If

            If remoteConnection.PlayoutRemoteManagerClient.MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then
                Return New BooleanResult(False, PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
            End If

            Try
                ' playerReference selects the player from the remote collection. If that lookup or
                ' the close throws, the inner handler returns False together with the exception.
                Dim closePlayersReturn =
                        Await remoteConnection.PlayoutRemoteManagerClient.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).CloseAsync()

                remoteConnection.AddToLog(String.Format(PlayoutStringResources.ClosePlayerValueSuccessText, playerReference, closePlayersReturn), AppLogItemStruct.SourceTypeEnum.AudioPlayer, RemoteLogging.LoggingLevelEnum.Trace)

                ' The result mirrors the value returned by CloseAsync, so a False from it reaches
                ' the caller as a plain failure with no message.
                Return New BooleanResult(closePlayersReturn)


            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        Catch ex As Exception

            ___BRDebug.ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)

            Return New BooleanResult(False, ex)

        Finally

#If (DEBUG = 1) Then
            ___BRDebug.ExitMethod2()
#End If

        End Try

    End Function

#End If


End Class
