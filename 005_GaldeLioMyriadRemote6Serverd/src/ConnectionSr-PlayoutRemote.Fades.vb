Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports GaldeLio.SmoothStream6
Imports Microsoft.AspNet.SignalR
Imports GaldeLio.Common6
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadNewsDatabaseCore6

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IVoiceTracksSr, ICredentialsSr, IDatabaseSr, IFavouritesSr, News.INewsSr, INewsSr6, IOcpSr, IPlayHistorySr
    Implements IConnectionSr, MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager, IReportsSr, IAnalysisSr, ISessionSr, IStationSr, MyriadTasks.ITasksSr, MyriadPlayoutCore6.Connections.RES.IDirectorySr, IImporterGroupsSr, MyriadPlayoutCore6.Connections.RES.ILogSr, MyriadPlayoutCore6.Connections.RES.IMediaSr, MyriadPlayoutCore6.Connections.RES.IScheduleSr, ISecuritySr

#Region "IMediaPlayerSr"

    ''' <summary>
    ''' Gets all volume changes currently running on a player reference.
    ''' </summary>
    ''' <param name="playerReference">Player to get the volume changes from</param>
    ''' <returns>List of all the volume changes. Error if action couldn't be carried out</returns>
    Public Async Function GetVolumeChangesAsync(playerReference As Integer) As Task(Of ObjectResult(Of List(Of VolumeChange))) Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.GetVolumeChangesAsync
        ' There are two catch levels. This outer one covers the session lookup and the guards and
        ' reports through ___BRDebug. The inner one around the player call returns the exception
        ' without reporting it.
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            ' This runs before any guard, so even a call that is rejected below updates the
            ' received date.
            connection.UpdateMessageReceivedDate()
            ' The guards run in order: the client exists, the client is connected, and the media
            ' engine players are available. Each returns its own message, so the caller can tell
            ' which stage is missing.
            If connection.PlayoutRemoteManagerClient Is Nothing Then Return New ObjectResult(Of List(Of VolumeChange))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            Dim playoutManager = connection.PlayoutRemoteManagerClient

            If Not playoutManager.IsConnected Then Return New ObjectResult(Of List(Of VolumeChange))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

            ' The null-conditional also covers a missing MediaEngineRemote, which gives the same
            ' media engine message.
            If (playoutManager.MediaEngineRemote?.RemoteMediaPlayers Is Nothing) Then Return New ObjectResult(Of List(Of VolumeChange))(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

            ' Any exception from looking up playerReference or from the remote call is returned as
            ' the result and is not reported.
            Try
                Return New ObjectResult(Of List(Of VolumeChange))(Await playoutManager.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).GetVolumeChangesAsync)
            Catch exception As Exception
                Return New ObjectResult(Of List(Of VolumeChange))(exception)
            End Try
        Catch exception As Exception
            ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, exception, True, False)
            Return New ObjectResult(Of List(Of VolumeChange))(exception)
        End Try

    End Function

    ''' <summary>
    ''' Fades a active sound on a player reference down from startTime to 0 (zero).
    ''' </summary>
    ''' <param name="playerReference">Player to fade</param>
    ''' <param name="startTime">Where the fade down of the volume are to start</param>
    ''' <param name="duration">Duration of the fade down</param>
    ''' <param name="notifyVolume">Minimum of this or the value of fromVolume will generate a notification when volume has reached that last value.
    ''' If NULL fade will always complete and volume will be set to 0</param>
    ''' <param name="changeReference">The volume change reference number. This needs to be between 1 and 98, as 99 and 0 (Zero) are 
    ''' two special change reference number. Error if action couldn't be carried out</param>
    ''' <returns>True of volumeChangeReference was created. Error if action couldn't be carried out</returns>
    Public Async Function FadeAsync(playerReference As Integer, startTime As TimeSpan, duration As TimeSpan, notifyVolume As Single, changeReference As VolumeChangeReasonEnum) As Task(Of BooleanResult) Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.FadeAsync
        ' This uses the same guards and catch layout as GetVolumeChangesAsync. Every early exit
        ' returns False together with a message.
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            Dim playoutManager = connection.PlayoutRemoteManagerClient

            If Not playoutManager.IsConnected Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

            If (playoutManager.MediaEngineRemote?.RemoteMediaPlayers Is Nothing) Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

            Try
                ' All arguments go to the player unchanged, and the player's Boolean is passed
                ' back as the result value.
                Return New BooleanResult(Await playoutManager.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).FadeAsync(startTime, duration, notifyVolume, changeReference))
            Catch exception As Exception
                ' An exception from the player lookup or the fade gives False with the exception
                ' attached, without being reported.
                Return New BooleanResult(False, exception)
            End Try
        Catch exception As Exception
            ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, exception, True, False)
            Return New BooleanResult(False, exception)
        End Try

    End Function

    ''' <summary>
    ''' Decreases a active sound the Current volume on the player reference to toVolume. Adds a reason of volumeChangeReference
    ''' </summary>
    ''' <param name="playerReference">Player to fade</param>
    ''' <param name="startTime">Where the fade down of the volume are to start</param>
    ''' <param name="duration">Duration of the fade down</param>
    ''' <param name="toVolume">At the end of the fade down the player will be this volume.</param>
    ''' <param name="changeReference">The volume change reference number. This needs to be between 1 and 98, as 99 and 0 (Zero) are 
    ''' two special change reference number. Error if action couldn't be carried out</param>
    ''' <returns>True of volumeChangeReference was created</returns>
    Public Async Function FadeToAsync(playerReference As Integer, startTime As TimeSpan, duration As TimeSpan, toVolume As Single, changeReference As VolumeChangeReasonEnum) As Task(Of BooleanResult) Implements MyriadPlayoutCore6.Connections.SignalR.IPlayoutManager.FadeToAsync
        ' This uses the same guards and error handling as FadeAsync; only the player method called
        ' differs.
        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
            Dim playoutManager = connection.PlayoutRemoteManagerClient

            If Not playoutManager.IsConnected Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)

            If (playoutManager.MediaEngineRemote?.RemoteMediaPlayers Is Nothing) Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToPlayoutLocationsMediaEngineText)

            Try
                ' startTime, duration, toVolume and changeReference are passed to the player
                ' unchanged, and its Boolean becomes the result value.
                Return New BooleanResult(Await playoutManager.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference).FadeToAsync(startTime, duration, toVolume, changeReference))
            Catch exception As Exception
                Return New BooleanResult(False, exception)
            End Try
        Catch exception As Exception
            ___BRDebug.ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, exception, True, False)
            Return New BooleanResult(False, exception)
        End Try

    End Function

#End Region

End Class
