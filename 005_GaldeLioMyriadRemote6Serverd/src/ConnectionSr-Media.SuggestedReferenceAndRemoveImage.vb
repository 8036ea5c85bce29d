Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Partial Class ConnectionSr

	''' <summary>
	''' Request a suggested unique external reference code for a media item
	''' </summary>
	Async Function GetMediaItemSuggestedUniqueExternalReferenceAsync(item As MediaItem) As Task(Of StringResult) Implements IMediaSr.GetMediaItemSuggestedUniqueExternalReferenceAsync
		' A Nothing item returns Nothing before the Try block, so the caller gets no StringResult.
		EnterMethod2(DebugMode.On, "")
		If item Is Nothing Then
			ExitMethod2(DebugMode.On, "no item")
			Return Nothing
		End If

		Try
			Dim remoteConn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
			remoteConn.UpdateMessageReceivedDate()

			Dim result = Await remoteConn.ServiceInstance.GetMediaItemSuggestedUniqueExternalReferenceAsync(item)
			' This logs the Count of the returned value, or "nothing" when none came back. A
			' Nothing value is still wrapped in a StringResult.
			Append2(___BRDebug.DebugMode, $"Result: {If(result Is Nothing, "nothing", result.Count)}")
			Return New StringResult(result)

		Catch ex As Exception
			ReportError(Nothing, "couldn't find connection", ex, True, False)
			' Any exception gives a StringResult with no value and the exception attached.
			Return New StringResult(Nothing, ex)
		Finally
			ExitMethod2(DebugMode.On, "")
		End Try

	End Function

  ''' <summary>
  ''' Remove the custom image at the specified slot from a media item
  ''' </summary>
  ''' <param name="mediaId">The media item to edit</param>
  ''' <param name="imageNumber">The image slot to remove</param>
  Async Function RemoveMediaImageAsync(mediaId As Integer, imageNumber As Integer) As Task(Of BooleanResult) Implements IMediaSr.RemoveMediaImageAsync
    EnterMethod2(DebugMode.On, "")

    Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
      Dim remoteConn As RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
      ' The received date is refreshed before any check, so rejected requests still mark the
      ' connection active.
      remoteConn.UpdateMessageReceivedDate()
      ' The checks run in order: station feature, then signed-in user, then edit rights on this
      ' item. A missing user returns without a log entry.
      If Not remoteConn.CanRemoteEditMedia Then
        remoteConn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CannotRemoveMediaImageMediaEditingNotEnabledForStationText, mediaId), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Normal)
        Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.RemoteEditingFeaturesAreNotEnabledForThisStationText)
      End If
      If remoteConn.MyriadUser Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserNotLoggedInText)
      If Not DbCoreShared.CanEditMediaItem(mediaId, remoteConn.MyriadUser, True) Then
        remoteConn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RejectedRemoveMediaImageNoPermissionsToEditDestinationItemText, mediaId), AppLogItemStruct.SourceTypeEnum.User, RemoteLogging.LoggingLevelEnum.Normal)
        Return New BooleanResult(False, String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoPermissionsToEditDestinationMediaItemValueText, mediaId))
      End If

      ' The attempt is logged before the removal, so it is recorded even if the call throws.
      remoteConn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RemovingMediaImageFromValueText, mediaId), AppLogItemStruct.SourceTypeEnum.User)

      Dim result = Await remoteConn.MyriadDatabase.Media.RemoveItemImageAsync(mediaId, imageNumber, True)
      If Common6.CommonMethods.IsSuccess(result) Then
        remoteConn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.RemovedMediaImageFromValueText, mediaId), AppLogItemStruct.SourceTypeEnum.User)
      Else
        ' If result is Nothing, the appended message is Nothing and only the base text is logged.
        remoteConn.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToRemoveMediaImageFromValueText, mediaId) & result?.FailOrExceptionMessage(), AppLogItemStruct.SourceTypeEnum.User)
      End If

      ' The database result is returned as is, so its failure details reach the caller.
      Return result
#Enable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    Catch ex As Exception
      ' Exceptions from the lookup or the database call become a failed BooleanResult that carries
      ' the exception.
      ReportError(Nothing, "couldn't find connection", ex, True, False)
      Return New BooleanResult(False, ex)
    Finally
      ExitMethod2(DebugMode.On, "")
    End Try

  End Function


End Class
