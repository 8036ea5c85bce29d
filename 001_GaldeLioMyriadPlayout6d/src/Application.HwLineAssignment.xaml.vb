' Routes hardware input line events to the playout engine. One async handler takes a line
' assignment, branches on its assignment type and casts it to the matching control class.
' Depending on that type, it drives the audio recorder at index 1, a player found by media id or
' by index, the command processor, or every player with an active loop. Off events are dropped
' unless the assignment asks to trigger on clear. Every action passes the hardware-input action
' source to the engine or processor it calls.
Imports System.Runtime.CompilerServices
Imports System.Security.Permissions
Imports System.Timers
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadMediaEngineCore6

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' As an Async Sub, this cannot be awaited, so the caller continues as soon as the first Await
    ''' is reached. Exceptions are not returned to the caller either.
    ''' </summary>
    Private Async Sub ProcessHwLineAssignmentEventAsync(
        assignment As LineAssignmentBase, isOn As Boolean, triggerOnClear As Boolean, sourceReference As String)
        ' A line going off reaches the Select only when triggerOnClear is set. Apart from command
        ' processor and preview disable handling, the branches do not look at isOn, so such a
        ' clear event performs the same action as the line going on.
        If Not isOn AndAlso Not triggerOnClear Then Return
        Select Case assignment.AssignmentType
            Case HardwareManagerBase.LineAssignmentTypeEnum.RecorderControl
                Dim recorders = MediaEngine.MediaRecorders
                Dim ctl = DirectCast(assignment, RecorderControl)
                ' The index is fixed at 1, so hardware lines only ever control that one recorder
                ' device.
                Const index As Integer = 1

                If IsInRange(index, 1, recorders.Devices.Count) Then

                    Dim recorder = DirectCast(recorders.Devices(index), MediaRecorderAudio)

                    Select Case ctl.Action
                        Case RecorderControl.ActionEnum.RecordClear
                            ' Record-clear starts a new recording from idle or continues a paused
                            ' or suspended one. In any other status, it does nothing.
                            If recorder.Status = MediaRecorderAudio.StatusEnum.Idle Then
                                recorder.RequestRecordItem(Nothing, MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                            ElseIf recorder.Status = MediaRecorderAudio.StatusEnum.Paused Or recorder.Status = MediaRecorderAudio.StatusEnum.Suspended Then
                                recorder.ResumeRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                            End If
                        Case RecorderControl.ActionEnum.RecordPause : recorder.PauseRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                        Case RecorderControl.ActionEnum.RecordResume : recorder.ResumeRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                        Case RecorderControl.ActionEnum.RecordAbandon : recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                        Case RecorderControl.ActionEnum.RecordComplete
                            ' A recording with no captured time is abandoned rather than saved.
                            ' For example, a RecordedTimeActual of zero takes the abandon path.
                            If recorder.RecordedTimeActual > TimeSpan.Zero Then
                                recorder.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                            Else
                                recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.HardwareInput)
                            End If
                    End Select

                End If

            Case HardwareManagerBase.LineAssignmentTypeEnum.MediaViewControl
                Dim ctl = DirectCast(assignment, MediaViewControl)

            Case HardwareManagerBase.LineAssignmentTypeEnum.MediaItemControl
                Dim ctl = DirectCast(assignment, MediaItemControl)
                ' Invalid media item assignments are ignored before any player lookup or database
                ' read.
                If Not ctl.IsValid Then Exit Select
                ' This looks for a player already holding this media id in any status. When none
                ' is found, the Else branch below may load the item instead.
                Dim player = MediaEngine.MediaPlayers.GetPlayerByMediaId(ctl.MediaId, 0, MediaPlayerState.StatusEnum.Any)

                If player IsNot Nothing Then
                    Select Case ctl.Action
                        Case MediaItemControl.ActionEnum.Close : Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case MediaItemControl.ActionEnum.ReCue : Await player.ReCueAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case MediaItemControl.ActionEnum.Pause : Await player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case MediaItemControl.ActionEnum.Play : Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case MediaItemControl.ActionEnum.PlayPause : Await player.PlayPauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        ' The target is the current played time plus or minus five seconds, with
                        ' no clamping here. From 00:00:12, forward seeks to 00:00:17; from
                        ' 00:00:03, backward passes minus two seconds to SeekPositionAsync.
                        Case MediaItemControl.ActionEnum.SkipForwards5 : Await player.SeekPositionAsync(player.State.PlayedTimeActual + TimeSpan.FromSeconds(5), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case MediaItemControl.ActionEnum.SkipBackwards5 : Await player.SeekPositionAsync(player.State.PlayedTimeActual - TimeSpan.FromSeconds(5), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case MediaItemControl.ActionEnum.PreviewDisable : player.PreviewMode = isOn
                        Case MediaItemControl.ActionEnum.PreviewToggle : player.PreviewMode = Not player.PreviewMode
                    End Select
                Else
                    ' With no player holding the item, only play, play-pause and re-cue have an
                    ' effect. Each one first reads the item from the database and stops silently
                    ' if it is not found.
                    Select Case ctl.Action
                        Case MediaItemControl.ActionEnum.Play, MediaItemControl.ActionEnum.PlayPause
                            Dim item = MyriadDatabase.Media.ReadItem(ctl.MediaId, True)
                            If item Is Nothing Then Exit Select
                            'not on a player, simulate a quick play
                            Await QuickPlayMediaItemAsync(item, New QuickPlayParams(item, QuickPlayMediaModeEnum.Normal, MediaEngCoreShared.PlayMediaSourceEnum.HardwareInput, PlayerOrderSettings.ItemTypesEnum.Auto), True)
                        Case MediaItemControl.ActionEnum.ReCue
                            Dim item = MyriadDatabase.Media.ReadItem(ctl.MediaId, True)
                            If item Is Nothing Then Exit Select
                            'not on a player, simulate a quick cue
                            Await QuickCueMediaItemAsync(item, New QuickPlayParams(item, QuickPlayMediaModeEnum.Normal, MediaEngCoreShared.PlayMediaSourceEnum.HardwareInput, PlayerOrderSettings.ItemTypesEnum.Auto), True)
                    End Select
                End If

            Case HardwareManagerBase.LineAssignmentTypeEnum.PlayerControl
                Dim players = MediaEngine.MediaPlayers
                Dim ctl = DirectCast(assignment, PlayerControl)

                ' PlayerIndex must lie between 1 and the player count, and the player is then
                ' looked up by that key. With four players, index 0 or 5 is ignored.
                If ctl.PlayerIndex > 0 And ctl.PlayerIndex <= players.Players.Count Then
                    Dim player = players.Players(ctl.PlayerIndex)

                    Select Case ctl.Action
                        Case PlayerControl.ActionEnum.Close
                            ' When the user preference forbids closing running media and the
                            ' player is playing, this does nothing. If the user, preferences or
                            ' players setting is Nothing, the comparison is not True and the close
                            ' goes ahead.
                            If CurrentUser?.Preferences?.Players?.PreventRunningMediaBeingClosed = True AndAlso player.State.IsPlaying Then
                            Else
                                Await player.CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            End If
                        Case PlayerControl.ActionEnum.ReCue : Await player.ReCueAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case PlayerControl.ActionEnum.SkipForwards5 : Await player.SeekPositionAsync(player.State.PlayedTimeActual + TimeSpan.FromSeconds(5), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case PlayerControl.ActionEnum.SkipBackwards5 : Await player.SeekPositionAsync(player.State.PlayedTimeActual - TimeSpan.FromSeconds(5), MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case PlayerControl.ActionEnum.Pause : Await player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                        Case PlayerControl.ActionEnum.PlayOrLoopComplete
                            ' A playing player with an active loop gets that loop completed
                            ' instead of a play or play-pause request. The loop's jump-to-end flag
                            ' is passed along.
                            If player.State.IsPlaying AndAlso player.State.HasActiveLoop Then
                                Await player.CompleteActiveLoopAsync(CBool(player.State.ActiveLoopHasJumpToEnd))
                            Else
                                Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            End If
                        Case PlayerControl.ActionEnum.PlayPauseOrLoopComplete
                            If player.State.IsPlaying AndAlso player.State.HasActiveLoop Then
                                Await player.CompleteActiveLoopAsync(CBool(player.State.ActiveLoopHasJumpToEnd))
                            Else
                                Await player.PlayPauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.HardwareInput)
                            End If

                        Case PlayerControl.ActionEnum.PreviewDisable : player.PreviewMode = isOn
                        Case PlayerControl.ActionEnum.PreviewToggle : player.PreviewMode = Not player.PreviewMode

                        Case PlayerControl.ActionEnum.ExecuteNow98
                    End Select
                End If

            Case HardwareManagerBase.LineAssignmentTypeEnum.CommandProcessorControl
                Dim ctl = DirectCast(assignment, CommandProcessorControl)
                ' On events use CommandText and clear events use ClearedCommandText. Either one
                ' runs only if it is non-empty.
                If isOn Then
                    If ctl.CommandText > "" Then
                        Dim cmd = ctl.CommandText
                        If Not ctl.UseLegacyCommandFormat Then
                            ' Unless the legacy format is selected, a constant line declaring
                            ' script version 6 is put before the command text.
                            cmd = $"const SCRIPT_VERSION = 6{vbCrLf}" & cmd
                        End If
                        ' The source reference is converted with CInt and passed to the command
                        ' processor. A value that CInt cannot convert throws before the command
                        ' runs.
                        Await CommandProcessor.PerformCommandAsync(cmd, "", ProcessorBase.CommandSourceEnum.HardwareInput, CInt(sourceReference))
                    End If

                ElseIf ctl.ClearedCommandText > "" Then
                    Dim cmd = ctl.ClearedCommandText
                    If Not ctl.UseLegacyCommandFormat Then
                        ' This is the same version prefix as for on events, but joined with a line
                        ' feed alone.
                        cmd = $"const SCRIPT_VERSION = 6{vbLf}" & cmd
                    End If
                    Await CommandProcessor.PerformCommandAsync(cmd, "", ProcessorBase.CommandSourceEnum.HardwareInput, CInt(sourceReference))
                End If

            Case HardwareManagerBase.LineAssignmentTypeEnum.OtherControl
                Dim appAction = DirectCast(assignment, OtherControl).Action
                If appAction = OtherControl.ActionEnum.PreviewPauseAll Then
                    ' The null-conditional chain stops the handler when the application, media
                    ' engine or player collection is not available.
                    If My.Application?.MediaEngine?.MediaPlayers?.Players Is Nothing Then Exit Select
                    ' This selects the players that have content and an active loop, whether or
                    ' not they are currently playing.
                    Dim playersPlaying = MediaEngine.MediaPlayers.Players.Values.
                        Where(Function(p) p.State.HasContent AndAlso p.State.HasActiveLoop).
                        ToList()
                    If playersPlaying Is Nothing OrElse playersPlaying.Count = 0 Then Exit Select
                    For Each player In playersPlaying
                        ' Each selected player's loop is completed in turn. Each completion is
                        ' awaited before the next player is handled.
                        Await player.CompleteActiveLoopAsync(player.State.ActiveLoop.JumpToEnd)
                    Next
                End If
        End Select
    End Sub

End Class
