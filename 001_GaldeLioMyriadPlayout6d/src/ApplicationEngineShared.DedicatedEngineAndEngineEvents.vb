' Builds a media engine dedicated to one station and handles the playback and recording events
' that media engines raise. CreateDedicatedMediaEngineAsync works through a fixed sequence:
' profile check, profile load, player creation and recorder creation. It returns Nothing at the
' first step that fails, and only an engine that passes every step gets its event handlers.
' Players find media files through ResolveMediaLocationAsync, which hands the work to the
' directory database. The action handlers pause ended songs, advance rotators and start quick
' plays. The recorder handler is bound to the _MediaEngine field and stores, deletes or starts
' recordings through the Myriad database.
Partial Public Class Application
  Inherits System.Windows.Application
  Implements GaldeLio.MyriadDatabaseCore6.IAppCallback

#Region "Constructors"

#End Region
#Region "Properties"

#End Region

  ''' <summary>
  ''' Returns Nothing when any step fails, so callers must check for it. The event handlers are
  ''' attached last, so a failed engine is returned as Nothing with no handlers attached.
  ''' </summary>
  Friend Async Function CreateDedicatedMediaEngineAsync(appType As MyriadMediaEngineCore6.MediaEngineSettings.LoadProfileAppTypeEnum, settingsFilenameSuffix As String, station As GaldeLio.MyriadDatabaseCore6.StationInfo) As System.Threading.Tasks.Task(Of GaldeLio.MyriadMediaEngineCore6.MediaEngine)
    Const se As DebugMode = DebugMode.dmDefault
    ___BRDebug.EnterMethod2(se, "", "CreateDedicatedMediaEngineAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4028)


    ' A missing settings object or an empty profile name is reported as an error before any engine
    ' is constructed.
    If My.Application.SharedSettings Is Nothing OrElse My.Application.SharedSettings.ProfileName = "" Then
      ___BRDebug.ReportError(My.Resources.MediaResources.LoadingTheMediaEngineBecauseNoProfileWasSuppliedErrorText, Nothing, SuppressApplicationMessageBoxes)
      ___BRDebug.ExitMethod2(se, "no profileName", "CreateDedicatedMediaEngineAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4032)
      Return Nothing
    End If

    Dim TheEngine = New GaldeLio.MyriadMediaEngineCore6.MediaEngine
    ' The resolver is assigned before the profile and players are created, so every player the
    ' engine builds can already resolve locations.
    TheEngine.ResolveMediaLocationAsync = New MyriadMediaEngineCore6.MediaPlayerBase.ResolveMediaLocationDelegateAsync(AddressOf ResolveMediaLocationAsync)

    With TheEngine
      ' LocalMedia stations get 6 for both values passed to LoadProfile; all other station types
      ' get 4 and 12.
      Dim nMsTimeout As Integer = If(station.StationType = StationsTable.StationTypeEnum.LocalMedia, 6, 4)
      Dim nMsOverlap As Integer = If(station.StationType = StationsTable.StationTypeEnum.LocalMedia, 6, 12)

      If Not .LoadProfile(appType, My.Application.SharedSettings.ProfileName, settingsFilenameSuffix, nMsTimeout, nMsOverlap, SuppressApplicationMessageBoxes) Then
        ___BRDebug.ExitMethod2(se, "mediaEngine failed to load Profile", "CreateDedicatedMediaEngineAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4047)
        Return Nothing
      End If

      ' Only the Preview player type is requested here.
      Dim nPlayerTypes As MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum = MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.Preview

      ' The application Guid is set before CreatePlayersAsync, so it is already in place while the
      ' players are being built.
      .ApplicationGuid = Me._PlayoutSettings.Guid
      Dim t = .CreatePlayersAsync(nPlayerTypes, SuppressApplicationMessageBoxes)
      Dim result As GaldeLio.Common6.BooleanResult = Await t
      Console.WriteLine("Create Players result: {0}", result?.ToString)

      ' If result is Nothing, then result?.Result = False evaluates to Nothing, which If treats as
      ' false. A null result therefore does not stop creation; only an explicit False does.
      If result?.Result = False Then
        ___BRDebug.ExitMethod2(se, "mediaEngine failed to create it's players", "CreateDedicatedMediaEngineAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4090)
        Return Nothing
      End If

      If Not .CreateRecorders(SuppressApplicationMessageBoxes) Then
        ___BRDebug.ExitMethod2(se, "mediaEngine failed to create it's recorders", "CreateDedicatedMediaEngineAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4098)
        Return Nothing
      End If

      AddHandler .NewPlayLogsAvailableEvent, AddressOf NewPlayLogsAvailableEvent
      AddHandler .PreviewActionEvent, AddressOf HandleMediaEnginePreviewActionEvent
      AddHandler .ActionEvent, AddressOf HandleMediaEngineActionEvent
    End With

    '-----------------------------

    ___BRDebug.ExitMethod2(se, "", "CreateDedicatedMediaEngineAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\ApplicationEngineShared.vb", 4108)
    Return TheEngine
  End Function 'CreateDedicatedMediaEngineAsync

  Public Async Function ResolveMediaLocationAsync(sender As MyriadMediaEngineCore6.MediaPlayerBase, item As MyriadMediaEngineCore6.MediaItem) As System.Threading.Tasks.Task
    ' Completes the item's location in place through the directory database and returns nothing
    ' itself.
    Await GaldeLio.MyriadDatabaseCore6.DbCoreShared.ResolveMediaItemLocationAsync(item, Me.DirectoryDatabase)
  End Function 'ResolveMediaLocationAsync


#Region "Handles"

  Private Async Sub HandleMediaEnginePreviewActionEvent(sender As MyriadMediaEngineCore6.MediaEngine, player As MyriadMediaEngineCore6.MediaPlayerBase, e As MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs)
    If player Is Nothing Or e Is Nothing Then Exit Sub

    Select Case e.Action
      Case MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionEnum.Ended
        Try
          ' Applies only when auto-close is off and the ended item is a song with a LogReference
          ' of 0. Such an item is marked handled and paused. Any exception raised here is
          ' discarded.
          If Not Me.PlayoutSettings.MediaEngineConnection.AutoCloseManuallyPlayedSongs AndAlso e.LogReference = 0 AndAlso e.MediaItem.ItemType = MyriadCore6.MediaItemTypes.Song Then
            e.Handled = True
            Await player.PauseAsync(MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Internal)
          End If
        Catch ex As Exception
        End Try
    End Select
  End Sub 'HandleMediaEnginePreviewActionEvent

  Private Async Sub HandleMediaEngineActionEvent(sender As MyriadMediaEngineCore6.MediaEngine, player As MyriadMediaEngineCore6.MediaPlayerBase, e As MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs)
    If player Is Nothing Or e Is Nothing Then Exit Sub

    With e
      Select Case .Action
        Case MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionEnum.Playing
          ' Only rotator items are advanced. Each time one starts playing, the next related item
          ' is selected and stored as next to play.
          If .MediaItem IsNot Nothing AndAlso .MediaItem.ContentType = MyriadCore6.ContentTypes.Rotator Then
            With .MediaItem
              ' With 3 related items and the playing MediaId at index 2, the index becomes 3 and
              ' wraps to 0. If IndexOf yields -1 for an id it cannot find, the increment also
              ' gives 0.
              Dim index As Integer = .RelatedMediaItems.IndexOf(player.MediaId)
              index += 1
              If index >= .RelatedMediaItems.Count Then
                index = 0
              End If
              .SelectedRelatedMediaItemIndex = index
              ' The rotator's timing is refreshed from the newly selected related item before the
              ' index is written to the database.
              .UpdateTimingFromRelated()
              ' ConfigureAwait(False) lets the rest of this handler, including the console line,
              ' continue on a thread other than the one that raised the event.
              Await Me.MyriadDatabase.Media.WriteMediaListItemNextToPlayAsync(.MediaId, .SelectedRelatedMediaItemIndex).ConfigureAwait(False)
            End With
          End If
          Console.WriteLine("{0} Media Playing: Player: {1}, '{2}'", ModGeneral.ToFixedFormat(Now, DateFormatEnum.dfYYYYMMDDHHMMSS), player.Reference, .MediaItem?.Summary)

        Case MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionEnum.Cued
          Console.WriteLine("{0} Media Cued   : Player: {1}, '{2}'", ModGeneral.ToFixedFormat(Now, DateFormatEnum.dfYYYYMMDDHHMMSS), player.Reference, .MediaItem.Summary)

        Case MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionEnum.Closed
          Console.WriteLine("{0} Media Closed : Player: {1}", ModGeneral.ToFixedFormat(Now, DateFormatEnum.dfYYYYMMDDHHMMSS), player.Reference)

        Case MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionEnum.PositionNotification
          ' A positive NewValue2 is read as a media id. It is converted to Int32 and looked up in
          ' the media table; an id that is not found is ignored.
          If e.NewValue2 > 0 Then
            Dim message As String = String.Format("MediaEngine.ActionEvent:PositionNotification '{0}'", e.NewValue2)
            ___BRDebug.Append(message, DebugMode.dmDefault, DebugIndent.diNone)
            Dim item As MyriadMediaEngineCore6.MediaItem = Me._MyriadDatabase.Media.ReadItem(Convert.ToInt32(e.NewValue2), True)
            If item IsNot Nothing Then
              ' The quick play is started on the same engine that raised the event, and its task
              ' is not awaited, so this handler continues without waiting for it.
              Me.QuickPlayMediaItemAsync(sender, New GaldeLio.MyriadDatabaseCore6.QuickPlayParams(sender, item, MyriadDatabaseCore6.QuickPlayMediaModeEnum.Normal, MyriadMediaEngineCore6.MediaEngCoreShared.PlayMediaSourceEnum.MediaEngine, MyriadMediaEngineCore6.PlayerOrderSettings.ItemTypesEnum.QuickPlay), True)
            End If
          End If
      End Select
    End With
  End Sub 'HandleMediaEngineActionEvent

  ''' <summary>
  ''' Unlike the handlers above, this one is bound through Handles to the _MediaEngine field, not
  ''' attached with AddHandler to a dedicated engine. Events from recorder devices that are not
  ''' MediaRecorderAudio are ignored.
  ''' </summary>
  Private Async Sub _MediaEngine_RecorderActionEvent(sender As MyriadMediaEngineCore6.MediaEngine, recorderDevice As MyriadMediaEngineCore6.MediaDeviceBase, e As MyriadMediaEngineCore6.MediaRecorderAudio.RecorderEventArgs) Handles _MediaEngine.RecorderActionEvent
    If TypeOf recorderDevice Is MyriadMediaEngineCore6.MediaRecorderAudio Then
      Select Case e.Action
        Case MyriadMediaEngineCore6.MediaRecorderAudio.RecorderEventArgs.ActionEnum.Recorded
          MediaItemRecorded(e.MediaItem)

        Case MyriadMediaEngineCore6.MediaRecorderAudio.RecorderEventArgs.ActionEnum.RecordingDiscarded
          If e.MediaItem IsNot Nothing Then
            ' The deletion is started without awaiting its task.
            Me.MyriadDatabase.Media.DeleteItemAsync(e.MediaItem.MediaId, Nothing, SuppressApplicationMessageBoxes)
          End If

        Case MyriadMediaEngineCore6.MediaRecorderAudio.RecorderEventArgs.ActionEnum.RecordRequested
          ' The second argument is True for every request except one from a Remote source. A
          ' result of 0 or less means no personal media id was found, so the request is marked
          ' handled and no recording starts.
          Dim mediaId As Integer = Me.MyriadDatabase.Media.FindFirstAvailablePersonalMediaId(Me._CurrentUser, e.ActionSource <> MyriadMediaEngineCore6.MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.Remote)
          If mediaId <= 0 Then
            e.Handled = True
          Else
            ' The original action source is passed on to the recording so that
            ' RecordMediaItemAsync can see where the request came from.
            Dim recordParams As New DesktopAppShared.RecordMediaItemParams With {.ActionSource = e.ActionSource}
            Await DesktopAppShared.RecordMediaItemAsync(mediaId, recordParams)
          End If
      End Select
    End If
  End Sub '_MediaEngine_RecorderActionEvent

#End Region

End Class 'Application
