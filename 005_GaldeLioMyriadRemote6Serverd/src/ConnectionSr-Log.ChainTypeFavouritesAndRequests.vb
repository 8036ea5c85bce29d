Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core

Partial Public Class ConnectionSr
  Inherits Microsoft.AspNet.SignalR.Hub(Of ICallbackSr)
  Implements GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr, IFavouritesSr


#Region "IRemoteLogging Implementations for DbCore.LogItem"

  ''' <summary>
  ''' Logs the new chain type on the client connection, then hands the change to the station's
  ''' playout log. The hour is identified by startSequence. The wrapped Boolean from the log becomes
  ''' the result, and any exception becomes a False result carrying that exception.
  ''' </summary>
  Public Async Function SetAllLogItemsInHourChainTypeAsync(stationId As Integer, startSequence As LogItemSequence, newChainType As LogItemChainTypeEnum) As Task(Of BooleanResult) Implements ILogSr.SetAllLogItemsInHourChainTypeAsync

    Try

#If cDebug Then
        DebugMode = modDebug.DebugModeFlag.DebugOn
        EnterMethod("stationId" + CStr(stationId))
#End If

      '-----------------------
      ' Get our connection
      Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

      ' Records activity on the connection before any work, so even a failing request counts as
      ' traffic.
      connection.UpdateMessageReceivedDate()

      connection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SettingChainTypeToValueForAllItemsInHourText, newChainType),
                      AppLogItemStruct.SourceTypeEnum.clientconnection,
                      RemoteLogging.LoggingLevelEnum.Normal)

      ' The playout log does the update. Its Boolean outcome is awaited and wrapped unchanged.
      Return New BooleanResult(Await GetPlayoutLog(stationId).SetAllItemsInHourChainTypeAsync(startSequence, newChainType, True))

    Catch ex As Exception
      ' The same connection error text is reported for every exception, not only for a failed
      ' connection lookup.
      ReportError(MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New BooleanResult(False, ex)

    Finally

#If cDebug Then
        ExitMethod("")
#End If
    End Try

  End Function

#End Region

#Region "Favourites Sets"


  ''' <summary>
  ''' Checks the login, loads the connection's favourites if needed, and finds the list entry of the
  ''' requested type whose Description equals title. It then builds a fresh FavouritesSet and fills
  ''' it from the file that entry names.
  ''' </summary>
  Public Async Function ReadFavouritesSet(setsType As GaldeLio.MyriadDatabaseCore6.DbCoreShared.FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet)) Implements IFavouritesSr.ReadFavouritesSet

    Try
#If cDebug Then
        DebugMode = modDebug.DebugModeFlag.DebugOn
        EnterMethod()
#End If

      '-----------------------
      ' Get our connection
      Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

      connection.UpdateMessageReceivedDate()

      '-----------------------
      ' If not logged in
      If connection.DirectoryDatabase Is Nothing OrElse
         DirectCast(connection.MyriadUser, Directory6.Contact)?.DirectoryPermissions Is Nothing Then
        Append("Not logged in")
        Return New ObjectResult(Of FavouritesSet)(Nothing, Localisation.My.Resources.GeneralResources.NotLoggedInText)
      End If

      '-----------------------
      ' If not yet loaded, get them from the database, it might not be connected before network check
      If connection.Favourites Is Nothing Then
        ' Favourites are loaded once per connection, on first use. A Nothing result and a False
        ' result are reported as separate failures.
        Dim res = Await connection.InitialiseFavouritesAsync()
        If res Is Nothing Then
          Append("InitialiseFavouritesAsync returned nothing")
          Return New ObjectResult(Of FavouritesSet)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.FailedToInitialiseFavouritesErrorText)
        End If
        If res.Result = False Then
          Append("InitialiseFavouritesAsync returned false: " + res.ToString)
          ' Passes the initialiser's own fail message and exception back to the client.
          Return New ObjectResult(Of FavouritesSet)(res.FailMessage, res.Exception)
        End If
      End If

      '-----------------------
      ' Get the set info from the favourites
      Dim SetInfo = connection.Favourites
      Dim CurSet As FavouritesSetListItem = Nothing

      ' FirstOrDefault takes the first exact Description match, so if two sets share a title, the
      ' later ones are never returned.
      Select Case setsType
        Case DbCoreShared.FavouritesTypeEnum.personal
          CurSet = SetInfo.PersonalSets.Items.FirstOrDefault(Function(f) f.Description = title)

        Case DbCoreShared.FavouritesTypeEnum.shared
          CurSet = SetInfo.SharedSets.Items.FirstOrDefault(Function(f) f.Description = title)

        Case DbCoreShared.FavouritesTypeEnum.network
          ' Only the network list is checked for Nothing. The personal and shared lists are used
          ' directly.
          If SetInfo.NetworkSets Is Nothing Then
            Append("No Network Sets available")
            Return New ObjectResult(Of FavouritesSet) With
                            {
                              .FailMessage = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoNetworkSetsAvailableText
                            }
          End If
          CurSet = SetInfo.NetworkSets.Items.FirstOrDefault(Function(f) f.Description = title)

        Case Else
          Append("Unknown Set Type")
          Return New ObjectResult(Of FavouritesSet)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotAValidSetTypeText)
      End Select

      ' A title with no match in the chosen list returns an item-not-found failure rather than an
      ' empty set.
      If CurSet Is Nothing Then
        ' The Sets don;t exist
        Return New ObjectResult(Of FavouritesSet) With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.ItemNotFoundText}
      End If

      '-----------------------
      ' Create a new FavouritesSet Object
      Dim NewSet As New FavouritesSet(setsType, connection.MyriadDatabase, Max(connection.StationId, 0))

      '-----------------------
      ' Load it from file
      Dim loaded As BooleanResult = Await NewSet.LoadFromFileAsync(CurSet.Filename)
      ' When loaded is Nothing, the ?. comparison yields Nothing, which If treats as not true, so
      ' the unloaded set is still returned. Only an explicit False result stops here.
      If loaded?.Result = False Then Return New ObjectResult(Of FavouritesSet)(DirectCast(loaded, ResultBase))

      '-----------------------
      ' Send it down
      Append("Returning  Sets")
      Return New ObjectResult(Of FavouritesSet)(NewSet)

    Catch ex As Exception
      ReportError(MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New ObjectResult(Of FavouritesSet)(ex)

    Finally

#If cDebug Then
        ExitMethod("")
#End If
    End Try

  End Function

#End Region

  ''' <summary>
  ''' Reads the target item with all additional info and checks that the user may edit that item's
  ''' hour. Only then does the playout log apply the listener request, using the caller's lock-slot
  ''' and hour-timing options.
  ''' </summary>
  Public Async Function UpdateItemWithListenerRequest(stationId As Integer, params As GaldeLio.MyriadPlayoutCore6.Connections.RES.ILogSr.UpdateItemWithListenerRequestParams) As Task(Of BooleanResult) Implements ILogSr.UpdateItemWithListenerRequestAsync

    Try

#If cDebug Then
        DebugMode = modDebug.DebugModeFlag.DebugOn
        EnterMethod("stationId" + CStr(stationId))
#End If

      ' Checked before the connection lookup, so a call without params records no activity and
      ' writes no log entry.
      If params Is Nothing Then Return New BooleanResult With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.NoParametersSuppliedText}

      '-----------------------
      ' Get our connection
      Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

      connection.UpdateMessageReceivedDate()

      connection.AddToLog(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UpdatingLogItemWithListenerRequestText,
                      AppLogItemStruct.SourceTypeEnum.clientconnection,
                      RemoteLogging.LoggingLevelEnum.Normal)

      Dim playoutlog = GetPlayoutLog(stationId)

      '-----------------------
      ' Find the Item
      Dim item = playoutlog.ReadItem(params.Reference, LogItemAdditionalInfoEnum.all)

      ' An unknown reference returns a fail message without reaching the permission check.
      If item Is Nothing Then Return New BooleanResult With {.FailMessage = MyriadDatabaseCore6.My.Resources.DatabaseResources.ItemNotFoundText}

      '-----------------------
      ' Check Permissions
      Dim online = If(connection.PlayoutRemoteManagerClient Is Nothing, False, connection.PlayoutRemoteManagerClient.IsOnAirController)

      ' The hour passed to the check is the item's own SequenceBaseDateTimeUtc. The connection
      ' counts as on-air only when it has a manager client that reports on-air control. Any result
      ' other than Success refuses the edit.
      If PlayoutCoreShared.CanEditHourResult(connection.MyriadUser, connection.MyriadDatabase?.DatabaseName, playoutlog.StationId, online, item.SequenceBaseDateTimeUtc, True) <> PlayoutCoreShared.CanEditHourResultEnum.Success Then
        ExitMethod("User does not have can permission to edit the scheduled hour")
        Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.UserDoesNotHavePermissionsToEditTheScheduledHourText)
      End If

      '-----------------------
      ' Update the item
      Return Await playoutlog.UpdateItemWithListenerRequestAsync(item, params.LockSlotIfNoRequestFound, params.UpdateHourTimings)

    Catch ex As Exception
      ' Exceptions from the lookup, the read or the update all end here as a False result with the
      ' exception.
      ReportError(MyriadRemote6.Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex)
      Return New BooleanResult(False, ex)

    Finally

#If cDebug Then
        ExitMethod("")
#End If
    End Try

  End Function

End Class
