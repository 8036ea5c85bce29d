' These hub methods answer a remote client's questions about the media engine at the playout
' location its connection is linked to. Each one finds the caller's remote connection from the
' SignalR connection id and updates its message-received date. It then checks, in order, that a
' playout manager client exists, that it is connected and that its media engine has a player
' collection. The first check that fails returns a failure result with that check's own message.
' Any exception is reported and returned as a failed result, and every call is bracketed by
' EnterMethod and ExitMethod, with ExitMethod in the Finally so it runs on every return path.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.Multimedia6
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr
    Implements MyriadPlayoutCore6.ICredentialsSr
    Implements MyriadRemote6.Core.IDatabaseSr
    Implements IFavouritesSr
    Implements Core.News.INewsSr
    Implements MyriadNewsDatabaseCore6.INewsSr6
    Implements IOcpSr
    Implements IPlayHistorySr
    Implements IPlayoutManager
    Implements IReportsSr
    Implements IAnalysisSr
    Implements ISessionSr
    Implements MyriadPlayoutCore6.IStationSr
    Implements Core.MyriadTasks.ITasksSr
    Implements IConnectionSr
    Implements MyriadPlayoutCore6.Connections.RES.IDirectorySr
    Implements IImporterGroupsSr
    Implements MyriadPlayoutCore6.Connections.RES.ILogSr
    Implements MyriadPlayoutCore6.Connections.RES.IMediaSr
    Implements MyriadPlayoutCore6.Connections.RES.IScheduleSr
    Implements ISecuritySr

#Region "MyriadMediaEngine"

    ''' <summary>
    ''' Returns True only when the caller's connection has a playout manager client that reports
    ''' itself connected. Any other state, or any exception, gives False.
    ''' </summary>
    Public Function IsAuthenticated() As Boolean Implements IPlayoutManager.IsAuthenticated
        Dim Enter = EnterMethod()
        Try
            ' The connection is used without a check, so an exception from the lookup or from
            ' using its result is handled by the Catch below, which reports it and returns False.
            Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId) 'Find connection from this call
            ' This runs before any of the state checks, so the date is updated even when the call
            ' then returns a failure result.
            Connection.UpdateMessageReceivedDate()
            If Connection.PlayoutRemoteManagerClient Is Nothing Then Return False
            If Not Connection.PlayoutRemoteManagerClient.IsConnected Then Return False
            Return True
        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return False
        Finally
            ExitMethod(Enter)
        End Try
    End Function

    ''' <summary>
    ''' The same three checks apply here as in the other methods. On success the result carries the
    ''' media engine's instance Guid, and on failure a message naming the first missing link.
    ''' </summary>
    Public Function GetMediaEngineInstanceGuid() As ObjectResult(Of Guid) Implements IPlayoutManager.GetMediaEngineInstanceGuid
        Dim Enter = EnterMethod()
        Try
            Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId) 'Find connection from this call
            Connection.UpdateMessageReceivedDate()
            If Connection.PlayoutRemoteManagerClient Is Nothing Then Return New ObjectResult(Of Guid)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            With Connection.PlayoutRemoteManagerClient
                If Not .IsConnected Then Return New ObjectResult(Of Guid)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                ' Because of the null-conditional operator, a missing MediaEngineRemote and a
                ' missing RemoteMediaPlayers both take this branch. That is why the next line can
                ' read MediaEngineRemote directly.
                If .MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New ObjectResult(Of Guid)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
                Return New ObjectResult(Of Guid)(.MediaEngineRemote.InstanceGuid)
            End With
        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of Guid)(ex)
        Finally
            ExitMethod(Enter)
        End Try
    End Function

    ''' <summary>
    ''' Every failure path, including exceptions, returns 0 together with the message or exception.
    ''' A caller must check the result's status rather than treat 0 as a real player count.
    ''' </summary>
    Public Function GetNumberPlayers() As IntegerResult Implements IPlayoutManager.GetNumberPlayers
        Dim Enter = EnterMethod()
        Try
            Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId) 'Find connection from this call
            Connection.UpdateMessageReceivedDate()
            If Connection.PlayoutRemoteManagerClient Is Nothing Then Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            With Connection.PlayoutRemoteManagerClient
                If Not .IsConnected Then Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                If .MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
                ' This reads the count from the players' NumberPlayers property; the list is not
                ' counted here.
                Return New IntegerResult(.MediaEngineRemote.RemoteMediaPlayers.NumberPlayers)
            End With
        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New IntegerResult(0, ex)
        Finally
            ExitMethod(Enter)
        End Try
    End Function

    ''' <summary>
    ''' The method returns the MediaEngineSettings object as MediaEngineRemote exposes it, after the
    ''' same connection checks as its siblings.
    ''' </summary>
    Public Function GetMediaEngineSettings() As ObjectResult(Of MediaEngineSettings) Implements IPlayoutManager.GetMediaEngineSettings
        Dim Enter = EnterMethod()
        Try
            Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId) 'Find connection from this call
            Connection.UpdateMessageReceivedDate()
            If Connection.PlayoutRemoteManagerClient Is Nothing Then Return New ObjectResult(Of MediaEngineSettings)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            With Connection.PlayoutRemoteManagerClient
                If Not .IsConnected Then Return New ObjectResult(Of MediaEngineSettings)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                If .MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New ObjectResult(Of MediaEngineSettings)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
                Return New ObjectResult(Of MediaEngineSettings)(.MediaEngineRemote.MediaEngineSettings)
            End With
        Catch ex As Exception
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of MediaEngineSettings)(ex)
        Finally
            ExitMethod(Enter)
        End Try
    End Function

    ''' <summary>
    ''' The method builds one MediaPlayerSummaryState per player so the client gets a serialisable
    ''' snapshot and not the remote player objects.
    ''' </summary>
    Public Function GetPlayersState() As ObjectResult(Of List(Of MediaPlayerSummaryState)) Implements IPlayoutManager.GetPlayersState
        Dim Enter = EnterMethod()
        Try
            Dim Connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId) 'Find connection from this call
            Connection.UpdateMessageReceivedDate()

            If Connection.PlayoutRemoteManagerClient Is Nothing Then Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            With Connection.PlayoutRemoteManagerClient
                If Not .IsConnected Then Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                If .MediaEngineRemote?.RemoteMediaPlayers Is Nothing Then Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)
                Dim PlayersState As New List(Of MediaPlayerSummaryState)
                With .MediaEngineRemote.RemoteMediaPlayers
                    ' The player collection is indexed from 1. For example, with three players the
                    ' loop reads Players(1), Players(2) and Players(3). With no players the loop
                    ' does not run, and the caller gets an empty list rather than Nothing.
                    For PlayerNo = 1 To .Players.Count
                        Dim MediaPlayerState As New MediaPlayerSummaryState
                        ' Each summary is filled from its player at the moment of the call, so the
                        ' list reflects the players' state only as of this read.
                        MediaPlayerState.ReadFromPlayer(.Players(PlayerNo))
                        PlayersState.Add(MediaPlayerState)
                    Next PlayerNo
                End With
                Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(PlayersState)
            End With
        Catch ex As Exception
            ' An exception raised partway through the loop discards the partial list. The caller
            ' receives only the exception.
            ReportError(Nothing, RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of List(Of MediaPlayerSummaryState))(ex)
        Finally
            ExitMethod(Enter)
        End Try
    End Function

#End Region

End Class
