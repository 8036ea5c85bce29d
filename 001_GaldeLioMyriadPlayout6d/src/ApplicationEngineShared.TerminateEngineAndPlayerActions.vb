' Shuts down a media engine and forwards user play, pause, re-cue and close commands to a media
' player. Each player command first checks the player's state and silently does nothing if the
' player has no media with length or is in an error state. Terminating an engine stops its
' players, detaches the play-log event and writes the remaining logs. If that engine is the
' application's current one, it also stops the shared gRPC callback server. The library-browse and
' file-import functions complete at once with Nothing and False.
Imports System.Windows
Imports GaldeLio.Common6.DebugExtensions
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback, ComponentModel.INotifyPropertyChanged

    Public Async Function TerminateMediaEngineAsync(engine As MediaEngine) As Task
        ___BRDebug.EnterMethod2(DebugMode.Debug, "", "TerminateMediaEngineAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4290)

        ' A missing engine is not an error; the method logs the exit and returns.
        If engine Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Debug, "no mediaengine to unload", "TerminateMediaEngineAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4293)
            Exit Function
        End If

        Await engine.TerminatePlayersAsync

        ' Detaching the handler stops the engine's new-play-log event from reaching this class
        ' while the remaining logs are written.
        RemoveHandler engine.NewPlayLogsAvailableEvent, AddressOf NewPlayLogsAvailableEvent

        WritePlayLogsToDatabaseAsync(engine)

        ' Only the application's current engine owns the shared gRPC callback server. Terminating
        ' any other engine leaves the server and the MediaEngine property untouched.
        If engine Is MediaEngine Then
            If _SharedCallbackHostGrpcServer IsNot Nothing Then
                Await _SharedCallbackHostGrpcServer.ShutdownAsync
                _SharedCallbackHostGrpcServer = Nothing

            End If

            MediaEngine = Nothing

        End If

        ___BRDebug.ExitMethod2(DebugMode.Debug, "", "TerminateMediaEngineAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4319)

    End Function


    Private Async Sub MediaPlayerPlayPauseToggle(player As MediaPlayerBase)
        If player Is Nothing OrElse player.State Is Nothing Then Exit Sub

        With player.State
            ' A zero status exits here, along with missing media, media without length and the
            ' error status.
            If .MediaItem Is Nothing OrElse Not .MediaItem.HasLength OrElse .Status = MediaPlayerState.StatusEnum.[Error] OrElse .Status = 0 Then Exit Sub

        End With


        With player
            ' While a loop is active and playing, the toggle completes the loop instead of
            ' pausing. The state's jump-to-end flag decides how the loop finishes.
            If .State.IsPlaying AndAlso .State.HasActiveLoop Then
                Await .CompleteActiveLoopAsync(.State.ActiveLoopHasJumpToEnd)

            Else
                Await player.PlayPauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)

            End If

        End With

    End Sub

    Private Async Sub MediaPlayerPlay(player As MediaPlayerBase)
        If player Is Nothing OrElse player.State Is Nothing Then Exit Sub

        With player.State
            ' Play is ignored when the player is already Playing, so a repeated command does not
            ' restart playback.
            If .MediaItem Is Nothing OrElse Not .MediaItem.HasLength OrElse .Status = MediaPlayerState.StatusEnum.[Error] OrElse .Status = 0 OrElse .Status = MediaPlayerState.StatusEnum.Playing Then Exit Sub

        End With


        Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)

    End Sub

    Private Async Sub MediaPlayerPause(player As MediaPlayerBase)
        If player Is Nothing OrElse player.State Is Nothing Then Exit Sub

        With player.State
            ' Pause only proceeds from the Playing status; any other status leaves the player
            ' unchanged.
            If .MediaItem Is Nothing OrElse Not .MediaItem.HasLength OrElse .Status = MediaPlayerState.StatusEnum.[Error] OrElse Not .Status = MediaPlayerState.StatusEnum.Playing Then Exit Sub

        End With


        Await player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)

    End Sub

    Public Async Function BrowseForLibraryItemAsync(parentElement As FrameworkElement, databaseBasic As MyriadDatabaseBase, currentUser As MyriadUser, mediaEngine As MediaEngine, params As MediaLibrary.BrowseForLibraryItemParams) As Task(Of MediaItem)
        Dim result As MediaItem = Nothing

        Await Task.CompletedTask
        Return result

    End Function

    Private Async Sub MediaPlayerReCue(player As MediaPlayerBase)
        If player Is Nothing OrElse player.State Is Nothing OrElse player.State.MediaItem Is Nothing OrElse Not player.State.MediaItem.HasLength Then Exit Sub

        With player
            With .State
                ' A player that is already Cued is not re-cued.
                If .MediaItem Is Nothing OrElse Not .MediaItem.HasLength OrElse .Status = MediaPlayerState.StatusEnum.[Error] OrElse .Status = MediaPlayerState.StatusEnum.Cued Then Exit Sub

            End With


            Await .ReCueAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)

        End With

    End Sub

    Private Async Sub MediaPlayerClose(player As MediaPlayerBase)
        If player Is Nothing OrElse player.State Is Nothing OrElse player.State.MediaItem Is Nothing OrElse Not player.State.MediaItem.HasLength Then Exit Sub

        With player
            With .State
                ' Playing media is protected from closing only when a user is logged in and that
                ' user's preference is set. With no current user, playing media can be closed. The
                ' non-short-circuit And evaluates both operands.
                If .MediaItem Is Nothing OrElse Not .MediaItem.HasLength OrElse .Status = MediaPlayerState.StatusEnum.[Error] OrElse .Status = 0 OrElse (CurrentUser IsNot Nothing AndAlso ((.Status = MediaPlayerState.StatusEnum.Playing) And CurrentUser.Preferences.Players.PreventRunningMediaBeingClosed)) Then Exit Sub

            End With


            Await .CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User)

        End With

    End Sub

    Public Async Function ImportFilesAsync(e As IViewTileEditable.ImportFilesEventArgs, overwriteExisting As Boolean) As Task(Of Boolean)

        ' The function always returns False after an already-completed await.
        Await Task.CompletedTask
        Return False

    End Function

End Class
