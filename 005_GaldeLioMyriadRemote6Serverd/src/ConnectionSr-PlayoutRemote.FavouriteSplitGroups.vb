' Server-side handlers let a remote session play or cue a favourite split group, or put a media
' item into a favourite slot of a shared or personal set. They are compiled only when
' PlayoutClient is not defined. Each handler first finds the caller's RemoteConnection from the
' hub context's connection id and refreshes its message-received date. Play and cue always go to
' the connection's playout remote manager client, which must exist and report being connected, and
' the result is logged on the connection. Setting an item edits the set file directly when the
' connection holds Favourites, and otherwise goes to the playout client in the same way.
#If Not PlayoutClient Then


Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

Partial Public Class ConnectionSr

#Region "Media Playback"

#Region "Split Group"

#Region "Favourites"

  ''' <summary>
  ''' Fails with a localized message, without calling the playout location, when no playout client
  ''' is attached or it is not connected. Otherwise the remote result is logged and then returned
  ''' unchanged.
  ''' </summary>
  Public Async Function FavouritesPlaySplitGroup(ByVal groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult) Implements ICredentialsSr.FavouritesPlaySplitGroup
    Dim conn As RemoteConnection = Nothing
    Try
      ' The lookup and every later step sit inside the Try, so a missing session or a failing
      ' remote call ends in the Catch below instead of reaching the caller.
      conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      With conn
        .UpdateMessageReceivedDate()
        If .PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
        With .PlayoutRemoteManagerClient
          If Not .IsConnected Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
          Dim result = Await .FavouritesPlaySplitGroupAsync(groupId, playMode)
          ' The null-conditional keeps the log call from throwing when the remote call gives
          ' Nothing, and Nothing is still returned to the caller.
          conn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.PlayFavouriteSplitGroupSuccessText, groupId, result?.ToString()), AppLogItemStruct.SourceTypeEnum.Connection, LoggingLevelEnum.Operation)
          Return result
        End With
      End With
    Catch ex As Exception
      ' The same connection-not-found text is reported whatever the exception was, including
      ' exceptions raised by the remote call itself.
      Dim resultText As String = ReportError(Me, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New BooleanResult(resultText, ex)
    End Try
  End Function
#End Region

#Region "Cue"

  ''' <summary>
  ''' Follows FavouritesPlaySplitGroup step for step and differs only in the remote method it calls
  ''' and in the log text.
  ''' </summary>
  Public Async Function FavouritesCueSplitGroup(ByVal groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult) Implements ICredentialsSr.FavouritesCueSplitGroup
    Dim conn As RemoteConnection = Nothing
    Try
      conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      With conn
        .UpdateMessageReceivedDate()
        If .PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
        With .PlayoutRemoteManagerClient
          If Not .IsConnected Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
          Dim result = Await .FavouritesCueSplitGroupAsync(groupId, playMode)
          conn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CueFavouriteSplitGroupSuccessText, groupId, result?.ToString()), AppLogItemStruct.SourceTypeEnum.Connection, LoggingLevelEnum.Operation)
          Return result
        End With
      End With
    Catch ex As Exception
      Dim resultText As String = ReportError(Me, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New BooleanResult(resultText, ex)
    End Try
  End Function
#End Region

#End Region

#End Region

#Region "Media"

#Region "Favourites"

  Public Async Function FavouritesSetItem(setType As DbCoreShared.FavouritesTypeEnum, title As String, favouriteIndex As Integer, mediaId As Integer) As Task(Of BooleanResult) Implements Core.IFavouritesSr.FavouritesSetItem
    Dim conn As RemoteConnection = Nothing
    Try
      conn = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      With conn
        .UpdateMessageReceivedDate()
        ' When the connection has no local Favourites, the edit goes to the playout location. The
        ' local path below runs only when Favourites is set.
        If .Favourites Is Nothing Then
          If .PlayoutRemoteManagerClient Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
          With .PlayoutRemoteManagerClient
            If Not .IsConnected Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
            Dim result = Await .FavouritesSetItemAsync(setType, title, favouriteIndex, mediaId)
            ' If(result, "") puts an empty string into the log message when the remote call
            ' returns Nothing.
            conn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SetFavouriteMediaSuccessText, title, favouriteIndex, mediaId, If(result, "")), AppLogItemStruct.SourceTypeEnum.Connection, LoggingLevelEnum.Operation)
            Return result
          End With
        End If
        With .Favourites
          Dim favouritesSetListItem As FavouritesSetListItem
          ' Permission and existence are both checked before any file is touched. For example, a
          ' PersonalSets request without CanEditPersonalSets fails here even if the title exists.
          ' Titles must match exactly, and the first match wins when titles repeat.
          Select Case setType
            Case DbCoreShared.FavouritesTypeEnum.SharedSets
              If Not .CanEditSharedSets Then
                LogDebug("not allowed to edit Shared Sets")
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAllowedToEditSharedSetsText)
              End If
              favouritesSetListItem = .SharedSets.Items.FirstOrDefault(Function(a) a.Title = title)
              If favouritesSetListItem Is Nothing Then
                LogDebug($"Shared Set '{title}' not found")
                Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SharedSetValueCouldNotBeFoundText, title))
              End If
            Case DbCoreShared.FavouritesTypeEnum.PersonalSets
              If Not .CanEditPersonalSets Then
                LogDebug("not allowed to edit Personal Sets")
                Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAllowedToEditPersonalSetsText)
              End If
              favouritesSetListItem = .PersonalSets.Items.FirstOrDefault(Function(x) x.Title = title)
              If favouritesSetListItem Is Nothing Then
                LogDebug($"Personal Set '{title}' not found")
                Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.PersonalSetValueCouldNotBeFoundText, title))
              End If
            Case Else
              LogDebug("not allowed")
              Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAllowedToEditThatSetTypeText)
          End Select
          ' A match with a blank Filename is rejected here, because there would be no file to load
          ' or save.
          If favouritesSetListItem Is Nothing OrElse String.IsNullOrWhiteSpace(favouritesSetListItem.Filename) Then
            LogDebug($"Favourites Set '{title}' not found")
            Return New BooleanResult(False, String.Format(MyriadDatabaseCore6.My.Resources.FavouritesResources.FavouritesSetValueNotFoundErrorText, title))
          End If
          ' Max clamps a negative StationId to 0, so a station id of -1 builds the set with 0.
          Dim [set] = New FavouritesSet(setType, .MyriadDatabase, Max(.StationId, 0))
          Dim result = Await [set].LoadFromFileAsync(favouritesSetListItem.Filename)
          ' Comparing the nullable Result with False is true only when a result came back and it
          ' failed. A Nothing result goes on to the edit.
          If result?.Result = False Then
            LogDebug(String.Format(MyriadDatabaseCore6.My.Resources.FavouritesResources.FavouritesSetValueCouldNotBeLoadedText, title))
            Return New BooleanResult(result)
          End If
          ' A mediaId of zero or below skips the database read and passes Nothing. For example,
          ' mediaId 0 with favouriteIndex 3 calls SetFavourite(3, Nothing).
          Dim mediaItem = If(mediaId <= 0, Nothing, conn.MyriadDatabase.Media.ReadItem(mediaId, True))
          [set].SetFavourite(favouriteIndex, mediaItem)
          ' The set is saved to the Filename it holds after loading, and the save result is
          ' returned as it is.
          Dim res = [set].SaveToFile([set].Filename)
          LogDebug("result: " & res?.ToString())
          Return res
        End With
      End With
    Catch ex As Exception
      ' Unlike the playback handlers, this one does not put the reported text into the returned
      ' result. Only False and the exception go back.
      ReportError(Me, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New BooleanResult(False, ex)
    End Try
  End Function

#End Region

#End Region

#Region "Media Playback"

#Region "Split Group"

#End Region

#End Region
End Class

#End If
