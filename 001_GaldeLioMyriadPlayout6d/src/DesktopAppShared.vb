' Hooks a handler into WPF's application-wide input pre-processing so that key presses anywhere in
' the app, whichever window has focus, run playout, favourite, media player and recorder commands.
' It also records audio into a given media slot. InitialiseApplicationWideKeyHandler must run once
' before any shortcut works, and every later key down then passes through one ordered chain of
' checks in CurInputManager_PreProcessInput until a branch runs a command or exits.
' RecordMediaItemAsync takes a recorder device and settings from My.Application and the open
' database, checks the media id and edit rights, and replaces any item already in the slot. It
' then starts the recorder on a new item and writes that item to the database.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.SmoothStream6

''' <summary>
''' Holds only Shared members and keeps no state of its own; everything it works on comes from
''' My.Application.
''' </summary>
Friend Class DesktopAppShared
    ''' <summary>
    ''' AddHandler adds the handler again on each call and nothing here removes it, so calling this
    ''' twice would make every shortcut fire twice.
    ''' </summary>
    Friend Shared Sub InitialiseApplicationWideKeyHandler()

        'Add a keyboard pre-processing handler to the application-wide Input Manager so we can use some global keyboard shortcuts.
        'This keyboard handler will do stuff even when a modal dialog is on top - in future maybe ignore those instances?

        AddHandler InputManager.Current.PreProcessInput, AddressOf CurInputManager_PreProcessInput

    End Sub

    ''' <summary>
    ''' Runs for every input event the InputManager stages, including mouse and stylus input, so it
    ''' filters down to keyboard key-down events before doing anything. The branches run in a fixed
    ''' order and the first match exits. As a result Alt+F12 is taken by the recorder branch before
    ''' the Ctrl section sees it. Any Ctrl combination leaves inside the Ctrl section, so the legacy
    ''' player block only ever sees keys pressed without Ctrl.
    ''' </summary>
    Private Shared Sub CurInputManager_PreProcessInput(ByVal sender As Object, ByVal e As System.Windows.Input.PreProcessInputEventArgs)

        'This shared sub will process our global key shortcuts. If the key isn't one we're interested in, then this sub will just ignore it.

        'Pause/Break - Toggle
        'Ctrl+Backspace - Toggle the chain type of the current item
        'Ctrl+Q - Cue
        'Ctrl+Shift+Q - PreCue
        'Ctrl+1-0 - Launch Favourite 1-10
        'Ctrl+Shift+1-0 - Launch Favourite 11-20
        'Alt+F12 - Abandon recording, Alt+Shift+F12 - Save recording
        'Ctrl+Shift+Alt+Insert - Add item to personal range

        'Notes: because the handler is on preprocess input rather than keydown or keyup etc, it works even when a modal dialog is open. 
        'A modal dialog intercepts the key events and stops them reaching the standard keydown, keyup and keypress events.

        'Why do this when each form can handle its own keydown events? The is because although we can set a local keyhandler, 
        'the handler only deals with key events when the keyboard focus is inside the relevant Window.

        Try


            ' Any exception below is logged by the Catch. Handled is only set after a
            ' command has executed, so a command that throws leaves the key unhandled and it
            ' carries on to the focused control.
            If Not e Is Nothing Then

                If Not e.StagingItem Is Nothing Then

                    If Not e.StagingItem.Input Is Nothing Then

                        ' Non-keyboard input (mouse, stylus, text) fails the type test below and
                        ' is left alone.
                        Dim eventArgs As InputEventArgs = e.StagingItem.Input

                        If TypeOf eventArgs Is KeyboardEventArgs Then

                            Dim keyboardArgs As KeyboardEventArgs = TryCast(eventArgs, KeyboardEventArgs)

                            If keyboardArgs Is Nothing Then Exit Sub

                            Dim keyRoutedEvent As RoutedEvent = keyboardArgs.RoutedEvent

                            Dim eventArgsKey As KeyEventArgs

                            eventArgsKey = TryCast(keyboardArgs, KeyEventArgs)

                            ' Keyboard events that are not key presses, such as focus changes,
                            ' which derive from KeyboardEventArgs but not KeyEventArgs, stop here.
                            If eventArgsKey Is Nothing Then Exit Sub

                            ' Only the KeyDown stage is acted on, so a press runs its command
                            ' once. Auto-repeat while a key is held raises further KeyDown events
                            ' and repeats the command.
                            If keyRoutedEvent Is Keyboard.KeyDownEvent Then

                                ' While Alt is held, WPF reports the key as Key.System and puts
                                ' the real key in SystemKey. Without this swap, Alt+F12 would
                                ' arrive as Key.System and never match the recorder branch.
                                Dim pressedKey As Key = If(eventArgsKey.Key = System.Windows.Input.Key.System, eventArgsKey.SystemKey, eventArgsKey.Key)

                                'Since WPF uses the right alt key to simulate an Alt-Ctrl keycombination we'll need to ignore the key press if it's the right alt key as this toggles menus
                                If Keyboard.IsKeyDown(System.Windows.Input.Key.RightAlt) Then Exit Sub

                                ' Every key down reaching this point is logged with its modifiers,
                                ' whether or not it turns out to be a shortcut.
                                ___BRDebug.Append("KeyPressed: " & pressedKey.ToString & ", Modifiers:" & Keyboard.Modifiers.ToString(), DebugMode.Keyboard, DebugIndent.None)

                                Select Case pressedKey

                                    ' Pause is matched whatever modifiers are held and acts only
                                    ' on the first entry in ActiveStations.
                                    Case Key.Pause
                                        My.Application?.ActiveStations.Values.FirstOrDefault()?.Qae?.ToggleModeCommand.Execute()
                                        eventArgsKey.Handled = True
                                        Exit Sub

                                    Case Key.Back
                                        ' The exact comparison means Ctrl+Shift+Backspace does not
                                        ' toggle the chain type; it falls through and is dropped,
                                        ' unhandled, in the Ctrl section's Case Else.
                                        If Keyboard.Modifiers = ModifierKeys.Control Then
                                            My.Application?.ActiveStations.Values.FirstOrDefault()?.Qae?.ToggleCurrentItemChainTypeCommand?.Execute()
                                            eventArgsKey.Handled = True
                                            Exit Sub
                                        End If
                                End Select

                                ' Control is tested as a bit, so extra modifiers still match:
                                ' Ctrl+Alt+Q cues and Ctrl+Shift+Q pre-cues.
                                If pressedKey = Key.Q AndAlso (Keyboard.Modifiers And ModifierKeys.Control) <> ModifierKeys.None Then
                                    If (Keyboard.Modifiers And ModifierKeys.Shift) <> ModifierKeys.None Then
                                        My.Application?.ActiveStations.Values.FirstOrDefault()?.Qae?.PreCueCommand?.Execute()
                                    Else
                                        ' The Go command is given the Cue reason, which is how
                                        ' this shortcut differs from other ways of firing Go.
                                        My.Application?.ActiveStations.Values.FirstOrDefault()?.Qae?.GoCommand?.Execute(QnxtAudioEngine.QaeGoReasonEnum.Cue)
                                    End If
                                    eventArgsKey.Handled = True
                                    Exit Sub
                                End If
                                ' Any combination that includes Alt, including Ctrl+Alt+F12, is
                                ' taken here, so it never reaches the Ctrl player-close shortcut
                                ' for F12.
                                If (Keyboard.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt AndAlso My.Application.MediaEngine IsNot Nothing And pressedKey = Key.F12 Then
                                    'Stop recording
                                    Dim recorder As MediaRecorderAudio = My.Application?.MediaEngine?.MediaRecorders?.Devices(MediaContentTypesEnum.Audio)
                                    ' Status None means there is nothing to stop; the key is still
                                    ' marked handled below, so it does not reach the focused
                                    ' control.
                                    If recorder.Status <> MediaRecorderAudio.StatusEnum.None Then
                                        ' A live recording is paused first; a recording already
                                        ' paused goes straight to the save or abandon call.
                                        If recorder.Status = MediaRecorderAudio.StatusEnum.Recording Then
                                            recorder.PauseRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                                        End If
                                        ' Shift picks save over abandon: Alt+Shift+F12 keeps the
                                        ' recording and plain Alt+F12 discards it.
                                        If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                                            'Save
                                            recorder.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                                        Else
                                            'Dump the recording
                                            recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                                        End If
                                    End If
                                    eventArgsKey.Handled = True
                                    Exit Sub
                                End If

                                'Ctrl shortcuts
                                If (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
                                    ' Every path through this Select exits the sub, so a Ctrl
                                    ' combination never falls through to the legacy player block.
                                    Select Case pressedKey
                                        ' Ctrl+Space exits without setting Handled, so the focused
                                        ' control still gets it.
                                        Case Key.Space
                                            Exit Sub
                                        ' Zero is the last favourite of each row of ten: Ctrl+0
                                        ' fires 10 and Ctrl+Shift+0 fires 20.
                                        Case Key.D0, Key.NumPad0
                                            My.Application?.Favourites?.FireFavouriteByIndexCommand?.Execute(If((Keyboard.Modifiers And ModifierKeys.Shift) <> ModifierKeys.None, 20, 10))
                                            eventArgsKey.Handled = True
                                            Exit Sub
                                        ' The offset relies on D1 to D9 being consecutive in the
                                        ' Key enum. For example, Ctrl+Shift+3 gives 10 + (D3 - D1)
                                        ' + 1 = 10 + 2 + 1 = 13.
                                        Case Key.D1 To Key.D9
                                            My.Application?.Favourites?.FireFavouriteByIndexCommand?.Execute((If((Keyboard.Modifiers And ModifierKeys.Shift) <> ModifierKeys.None, 10, 0) + (pressedKey - Key.D1) + 1))
                                            eventArgsKey.Handled = True
                                            Exit Sub
                                        ' Same mapping for the number pad: Ctrl+NumPad4 gives 0 +
                                        ' 3 + 1 = 4, and with Shift it gives 14.
                                        Case Key.NumPad1 To Key.NumPad9
                                            My.Application?.Favourites?.FireFavouriteByIndexCommand?.Execute((If((Keyboard.Modifiers And ModifierKeys.Shift) <> ModifierKeys.None, 10, 0) + (pressedKey - Key.NumPad1) + 1))
                                            eventArgsKey.Handled = True
                                            Exit Sub
                                        Case Key.Home
                                            'Ctrl+Home: jump the log view home
                                            If TypeOf Keyboard.FocusedElement Is TextBox Then Exit Sub
                                            My.Application?.LogViewJumpHomeCommand?.Execute()
                                            eventArgsKey.Handled = True
                                            Exit Sub
                                        Case Key.Insert
                                            ' The flags are single bits (Alt 1, Control 2, Shift
                                            ' 4), so adding them gives 7. Only the exact
                                            ' Ctrl+Shift+Alt combination passes, and Ctrl+Insert
                                            ' alone exits unhandled.
                                            If Not Keyboard.Modifiers = (ModifierKeys.Shift + ModifierKeys.Control + ModifierKeys.Alt) Then Exit Sub
                                            My.Application?.RecordIntoPersonalRangeCommand?.Execute()
                                            eventArgsKey.Handled = True
                                            Exit Sub
                                        Case Key.F1 To Key.F12
                                            ' When legacy shortcuts are on, Ctrl+F-keys exit
                                            ' unhandled here, and the legacy block below never
                                            ' sees them either.
                                            If My.Application.MediaEngine Is Nothing OrElse My.Application.PlayoutSettings.Keyboard.UseLegacyPlayerShortcuts Then Exit Sub
                                            Select Case pressedKey
                                                Case Key.F1, Key.F4, Key.F7, Key.F10
                                                    ' Play/pause keys step by three through the
                                                    ' consecutive F-key values: F1 gives 0\3+1 = 1, F4
                                                    ' gives 2 and F7 gives (6\3)+1 = 3. Shift adds 4, so
                                                    ' Ctrl+Shift+F7 targets player 7.
                                                    Dim tray As Integer = (pressedKey - Key.F1) \ 3 + 1
                                                    If (Keyboard.Modifiers And ModifierKeys.Shift) <> ModifierKeys.None Then
                                                        tray += 4
                                                    End If
                                                    My.Application.MediaPlayerPlayPauseToggleCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(tray))
                                                    eventArgsKey.Handled = True
                                                    Exit Sub
                                                Case Key.F2, Key.F5, Key.F8, Key.F11
                                                    ' Recue keys use the same step: F2 gives 1, F5 gives
                                                    ' 2, F8 gives 3 and F11 gives 4, plus 4 with Shift.
                                                    Dim tray As Integer = (pressedKey - Key.F2) \ 3 + 1
                                                    If (Keyboard.Modifiers And ModifierKeys.Shift) <> ModifierKeys.None Then
                                                        tray += 4
                                                    End If
                                                    My.Application.MediaPlayerReCueCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(tray))
                                                    eventArgsKey.Handled = True
                                                    Exit Sub
                                                Case Key.F3, Key.F6, Key.F9, Key.F12
                                                    ' Close keys: F3 gives 1 up to F12 giving 4, plus 4
                                                    ' with Shift. Alt+F12 never gets here because the
                                                    ' recorder branch took it.
                                                    Dim tray As Integer = (pressedKey - Key.F3) \ 3 + 1
                                                    If (Keyboard.Modifiers And ModifierKeys.Shift) <> ModifierKeys.None Then
                                                        tray += 4
                                                    End If
                                                    My.Application.MediaPlayerCloseCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(tray))
                                                    eventArgsKey.Handled = True
                                                    Exit Sub
                                                Case Else
                                                    Exit Sub
                                            End Select
                                        Case Else
                                            Exit Sub
                                    End Select

                                End If

                                ' Reached only without Ctrl. Both operands of And are evaluated,
                                ' so PlayoutSettings is read even when MediaEngine is Nothing.
                                If My.Application.MediaEngine IsNot Nothing And My.Application.PlayoutSettings.Keyboard.UseLegacyPlayerShortcuts Then
                                    'Legacy player shortcuts: F1 play, F2 pause, F3 recue, F4 close (and so on for the next players)
                                    Select Case pressedKey
                                        Case Key.F1, Key.F5, Key.F9
                                            ' Legacy keys step by four, one column per action: F9
                                            ' gives (8\4)+1 = 3. The exact Shift test means
                                            ' Shift+F9 targets player 6, but Shift+Alt+F9 stays on
                                            ' player 3.
                                            Dim tray As Integer = (pressedKey - Key.F1) \ 4 + 1
                                            If Keyboard.Modifiers = ModifierKeys.Shift Then
                                                tray += 3
                                            End If
                                            My.Application.MediaPlayerPlayCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(tray))
                                            ' No Exit Sub is needed in these cases because nothing
                                            ' follows the Select.
                                            eventArgsKey.Handled = True
                                        Case Key.F2, Key.F6, Key.F10
                                            Dim tray As Integer = (pressedKey - Key.F2) \ 4 + 1
                                            If Keyboard.Modifiers = ModifierKeys.Shift Then
                                                tray += 3
                                            End If
                                            My.Application.MediaPlayerPauseCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(tray))
                                            eventArgsKey.Handled = True
                                        Case Key.F3, Key.F7, Key.F11
                                            Dim tray As Integer = (pressedKey - Key.F3) \ 4 + 1
                                            If Keyboard.Modifiers = ModifierKeys.Shift Then
                                                tray += 3
                                            End If
                                            My.Application.MediaPlayerReCueCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(tray))
                                            eventArgsKey.Handled = True
                                        Case Key.F4, Key.F8, Key.F12
                                            ' F12 gives (F12 - F4)\4+1 = 8\4+1 = 3, and 6 with
                                            ' Shift alone.
                                            Dim tray As Integer = (pressedKey - Key.F4) \ 4 + 1
                                            If Keyboard.Modifiers = ModifierKeys.Shift Then
                                                tray += 3
                                            End If
                                            My.Application.MediaPlayerCloseCommand.Execute(My.Application.MediaEngine.MediaPlayers.Players(tray))
                                            eventArgsKey.Handled = True
                                        Case Else
                                            Exit Sub
                                    End Select

                                End If

                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The exception is logged and swallowed, so a failing shortcut never escapes into
            ' WPF's input processing.
            ___BRDebug.Append("Keyboard shortcut failed: " & ex.ToString(), DebugMode.Keyboard, DebugIndent.None)
        End Try
    End Sub

    ''' <summary>
    ''' Settings for RecordMediaItemAsync. By default it records audio, checks edit rights, picks
    ''' any available device, uses the User action source and does not force a start mode. The
    ''' function writes the chosen device and its content type back into this object, so a caller
    ''' reusing it sees those values.
    ''' </summary>
    Friend Class RecordMediaItemParams
        Public ContentType As MediaContentTypesEnum = MediaContentTypesEnum.Audio
        Public CheckPermissions As Boolean = True
        Public RecorderDevice As MediaDeviceBase = Nothing
        Public ActionSource As MediaPlayerState.PlayerEventArgs.ActionSourceEnum = MediaPlayerState.PlayerEventArgs.ActionSourceEnum.User
        Public ForceStartMode As AudioRecorderBase.RecordFileParams.StartModeEnum?
    End Class


    ''' <summary>
    ''' Returns True only when the recorder has started on the new item and that item has been
    ''' written to the database; every guard failure logs a reason and returns False.
    ''' </summary>
    Friend Shared Async Function RecordMediaItemAsync(mediaId As Integer, params As RecordMediaItemParams) As System.Threading.Tasks.Task(Of Boolean)

        'Records media into a new clip with a given mediaid

        ___BRDebug.EnterMethod2(DebugMode.Media, $"media id {mediaId.ToInvariantString}")

        If My.Application.MyriadDatabase Is Nothing Then 'Guard
            ___BRDebug.ExitMethod2(DebugMode.Media, "No Myriad database open")
            Return False
        End If
        Dim db As MyriadDatabase = My.Application.MyriadDatabase

        ' A Nothing argument is treated as all defaults.
        If params Is Nothing Then params = New RecordMediaItemParams()

        Dim RecorderAudio As MediaRecorderAudio

        With params

            If .RecorderDevice Is Nothing Then
                ' If MediaEngine or MediaRecorders is Nothing, the null-conditional chain gives
                ' Nothing and the guard below returns False.
                .RecorderDevice = My.Application.MediaEngine?.MediaRecorders?.GetAvailableDevice(.ContentType)
                If .RecorderDevice Is Nothing Then 'Guard
                    ___BRDebug.ExitMethod2(DebugMode.Media, "no device available")
                    Return False
                End If
            End If

            ' The device's own content type replaces the requested one, so a supplied device wins
            ' over ContentType.
            .ContentType = .RecorderDevice.DeviceContentType
            ' Only audio recorders are supported; any other device type fails this cast and the
            ' function returns False.
            RecorderAudio = TryCast(.RecorderDevice, MediaRecorderAudio)

            If RecorderAudio Is Nothing Then 'Guard
                ___BRDebug.ExitMethod2(DebugMode.Media, "device is not a valid MediaRecorderAudio")
                Return False
            End If

        End With


        With db

            'Check the media id is valid
            If Not .Media.IsMediaIdValid(mediaId) Then
                ___BRDebug.ExitMethod2(DebugMode.Media, "invalid MediaId")
                Return False
            End If

            ' Callers that have already checked rights can turn this off with CheckPermissions =
            ' False.
            If params.CheckPermissions Then
                'See if the current user can edit the item
                If Not DbCoreShared.CanEditMediaItem(mediaId, My.Application.CurrentUser) Then
                    ___BRDebug.ExitMethod2(DebugMode.Media, "cannot edit item")
                    Return False
                End If
            End If

            'Delete the slot if it already has an item:
            Dim itemIDs As List(Of Integer) = .Media.ReadIdsInUse(mediaId, mediaId, False, True)
            ' The id range runs from mediaId to mediaId, so this looks only at this slot. Any
            ' existing item is deleted before recording starts, and stays deleted if RecordItem
            ' later fails.
            If Not (itemIDs Is Nothing OrElse itemIDs.Count <= 0) Then
                Await .Media.DeleteItemAsync(mediaId, Nothing, True)
            End If


            'Create a new media item
            Dim newMediaItem As MediaItem = New MediaItem(mediaId, "Recording", TimeSpan.Zero)
            ' The new item has the title "Recording", zero duration, a red custom background, the
            ' current user as artist (if any) and the machine name in its description.
            With newMediaItem
                .UseCustomColors = True
                .BackColor = System.Windows.Media.Colors.Red
                If Not My.Application.CurrentUser Is Nothing Then .AddArtist(0, My.Application.CurrentUser.Name)
                .ItemDescription = "On " & Environment.MachineName
                ' The file path comes from the media id and the database's primary audio format;
                ' the same path is passed to the recorder below as its target.
                .MediaLocation = db.Media.GetItemFilename(.MediaId, db.DatabaseSettings.Media.PrimaryAudioFormat.FormatType) 'set its file location
            End With

            '(re) start recording
            Dim fileParams As New AudioRecorderBase.RecordFileParams
            With fileParams

                'Record into this file
                .Filename = newMediaItem.MediaLocation

                'Decide when to start recording
                If Not My.Application.CurrentUser Is Nothing Then
                    ' If there is no current user, StartMode keeps whatever default
                    ' RecordFileParams has, unless a start mode is forced below.
                    If My.Application.CurrentUser.Preferences.Recorders.UseLevelTrigger Then
                        .StartMode = AudioRecorderBase.RecordFileParams.StartModeEnum.LevelTrigger
                        .LevelTriggerPercent = My.Application.CurrentUser.Preferences.Recorders.LevelTriggerPercent 'Set the trigger level
                    Else
                        .StartMode = AudioRecorderBase.RecordFileParams.StartModeEnum.Immediate
                    End If
                End If

                ' A forced start mode always overrides the user's level-trigger preference.
                If params.ForceStartMode.HasValue Then
                    'Overwrite the user's choice 
                    .StartMode = params.ForceStartMode.Value
                End If

                'format
                .DestinationFormat = db.DatabaseSettings.Media.PrimaryAudioFormat.GetCopy()

                'Create peak files while recording
                .WritePeakFile = db.DatabaseSettings.Media.PeakFilesCreateWhileRecording

                ' When local recording is on, the recorder is given the system temp folder as a
                ' temporary path while Filename stays the final library location.
                If My.Application.MediaEngine.Settings.NewMedia.RecordMediaLocally Then
                    'Record to local temporary folder
                    .RecordingTemporaryPath = System.IO.Path.GetTempPath
                End If

            End With

            ' The database record is written only after RecordItem reports success; on failure
            ' nothing is written and False is returned.
            If RecorderAudio.RecordItem(newMediaItem, fileParams, params.ActionSource) Then

                db.Media.WriteItem(newMediaItem, MediaItemAdditionalInfoEnum.None, MyriadMedia.WriteMediaItemFlags.None)

                ___BRDebug.ExitMethod2(DebugMode.Media, "Success")
                Return True

            End If

            ___BRDebug.ExitMethod2(DebugMode.Media, "failed to record")
            Return False
        End With
    End Function


End Class
