' Exposes quick-play, quick-cue and split-control operations to SignalR clients of the playout
' manager. Each method checks authentication and application state first and reports a failed
' precondition through its returned result object with a resource message. Quick play and quick
' cue take the media item from the open database when a non-zero id is given, attach this client's
' media engine, then pass the parameters to the application-level play or cue routine. Cueing a
' split group goes through the favourites model's split manager connection. Registering as split
' controller holds the station split manager's semaphore, so only one registration runs at a time.
Imports System.Security.Cryptography
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Authentication.v4
Imports GaldeLio.Common6.Commands
Imports GaldeLio.Common6.Connections
Imports GaldeLio.Common6.Connections.WebService
Imports GaldeLio.Common6.TestableFileSystem
Imports GaldeLio.Common6.UI.Prompts
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DatabaseMigrations
Imports GaldeLio.MyriadDatabaseCore6.Exports
Imports GaldeLio.MyriadDatabaseCore6.Imports
Imports GaldeLio.MyriadDatabaseCore6.Media
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineCore6.Media
Imports GaldeLio.MyriadMediaEngineCore6.Playlist
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.OnAirs
Imports GaldeLio.MyriadPlayoutCore6.ScheduledEvents
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports Microsoft.AspNet.SignalR
Imports Microsoft.Win32

Namespace Connections.SignalR


  Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

    Public Async Function FavouritesCueSplitGroup(groupId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.FavouritesCueSplitGroup
      ' Tracked before any check, so rejected calls are counted as well.
      Me.MetricsWatcher.TrackEvent("FavouritesCueSplitGroupItem", Metrics.GetPropertiesFromPairsArray("groupId", groupId), Nothing)

      Using Resolver.New(DebugContext, "groupId:" & groupId)
        If Not IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        ' Favourites must be loaded, have network sets and hold a split manager connection, in
        ' that order, before a cue can be sent.
        If My.Application.Favourites Is Nothing Then Return New BooleanResult(False, FavouritesResources.NoFavouritesText)
        Dim favouritesModel As FavouritesModel = My.Application.Favourites

        If favouritesModel.NetworkSets Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NoFavouritesSplitGroupsText)

        If favouritesModel.SplitManagerConnection Is Nothing Then Return New BooleanResult(False, PlayoutStringResources.NotConnectedToSplitManagerText)

        ' A Cue action for the requested group, stamped with the current UTC time; the other two
        ' identifiers are passed as -1.
        Dim options As New SplitGroupActionEventArgs(-1, SplitActionEventArgsBase.ActionTypeEnum.Cue, groupId, -1, DateTime.UtcNow)
        Dim success As Boolean = Await favouritesModel.SplitManagerConnection.CueSplitGroupAsync(options)

        ' A false from the connection becomes a failed result with the cue failure text rather
        ' than an exception.
        If Not success Then Return New BooleanResult(False, PlayoutStringResources.FailedToCueText)

        Return BooleanResult.TrueResult()
      End Using
    End Function


    ''' <summary>
    ''' Play a media item using a quickplay
    ''' </summary>
    Public Async Function QuickPlayMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult) Implements IPlayoutManager.QuickPlayMediaItem
      Me.MetricsWatcher.TrackEvent("QuickPlayMediaItemAsync")

      ' Checked before authentication, so a null params always reports the missing-parameters
      ' error first.
      If params Is Nothing Then Return New IntegerResult(0, CommandResources.NoParamsSpecifiedErrorText)

      If Not IsAuthenticated() Then Return New IntegerResult(0, GeneralResources.NotAuthenticatedText)

      If My.Application?.MyriadDatabase Is Nothing Then Return New IntegerResult(0, DatabaseResources.NoDatabaseOpenText)

      ' Load the media item
      Dim paramsWithItem = params

      ' An id of 0 keeps whatever Item the caller put in params; any other id replaces it with the
      ' database record, e.g. mediaId 42 reads item 42. Either way a missing item is rejected just
      ' below.
      If Not mediaId = 0 Then
        paramsWithItem.Item = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
      End If

      ' Check we have all the data we need
      If paramsWithItem.Item Is Nothing Then Return New IntegerResult(0, PlayoutStringResources.NoMediaIdItemSpecifiedText)

      ' The item is played on this connection's own media engine.
      paramsWithItem.MediaEngine = GetMyMediaEngine()

      ' The integer from the application routine is wrapped as the successful result.
      Dim result As Integer = Await My.Application.QuickPlayMediaItemAsync(Me, params, True)

      Return New IntegerResult(result)
    End Function


    ''' <summary>
    ''' Cue a media item using a quickplay
    ''' </summary>
    Public Async Function QuickCueMediaItem(mediaId As Integer, params As QuickPlayParams) As Task(Of IntegerResult) Implements IPlayoutManager.QuickCueMediaItem
      Me.MetricsWatcher.TrackEvent("QuickCueMediaItemAsync")

      If params Is Nothing Then Return New IntegerResult(0, CommandResources.NoParamsSpecifiedErrorText)

      If Not IsAuthenticated() Then Return New IntegerResult(0, GeneralResources.NotAuthenticatedText)

      If My.Application?.MyriadDatabase Is Nothing Then Return New IntegerResult(0, DatabaseResources.NoDatabaseOpenText)

      ' Load the media item
      Dim paramsWithItem = params

      ' Same item rule as quick play: 0 keeps the supplied Item, any other id reads it from the
      ' database.
      If Not mediaId = 0 Then
        paramsWithItem.Item = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
      End If

      ' Check we have all the data we need
      If paramsWithItem.Item Is Nothing Then Return New IntegerResult(0, PlayoutStringResources.NoMediaIdItemSpecifiedText)

      paramsWithItem.MediaEngine = GetMyMediaEngine()

      ' Differs from quick play only in calling the cue routine.
      Dim result As Integer = Await My.Application.QuickCueMediaItemAsync(Me, params, True)

      Return New IntegerResult(result)
    End Function


    Public Async Function SplitsRegisterAsController(info As ISplitManager.SplitsRegisterInformation) As Task(Of BooleanResult) Implements IPlayoutManager.SplitsRegisterAsController
      Using Resolver.New(DebugContext)
        If Not IsAuthenticated() Then Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)

        If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, DatabaseResources.NoDatabaseOpenText)

        ' Get the connected station from the client
        Dim stationInfo As ActiveStationInfo = GetSelectedStation()
        If stationInfo Is Nothing Then Return New BooleanResult(False, DatabaseResources.StationNotOpenText)

        Dim stationSplitManager As SplitManager = TryCast(stationInfo.SplitManager, SplitManager)

        ' TryCast yields Nothing for a missing or differently typed split manager, so this one
        ' check rejects both cases.
        If TypeOf stationSplitManager IsNot SplitManager Then Return New BooleanResult(False, PlayoutStringResources.NotConfiguredWithSplitManagerText)

        ' =========================================
        ' Actually register them as the controller

        ' Lock the controller before attempting to register
        Dim haveLock As Boolean = Await stationSplitManager.SplitControllerLockSemaphore.WaitAsync(10000)

        ' Waits at most 10000 ms; on timeout the Try block is never entered, so no release happens
        ' for a lock that was not taken.
        If Not haveLock Then Return New BooleanResult(False, PlayoutStringResources.FailedToRegisterAsSplitControllerTimeoutWaitingForLockText)

        Try
          ' If this same connection is already the controller, success is returned without
          ' replacing its information or requesting a connection again.
          If stationSplitManager.SplitController IsNot Nothing AndAlso stationSplitManager.SplitController.RemoteConnectionId.Equals(Me.Context.ConnectionId) Then
            Await Task.CompletedTask
            Return(New BooleanResult(True))
          End If

          ' The controller is identified by the SignalR connection id and replaces any controller
          ' already set.
          Dim controllerinfo As New ISplitManager.ControllerInformation(Me.Context.ConnectionId, info)
          stationSplitManager.SplitController = controllerinfo
          ' The connection request is made only after the new controller is stored.
          stationSplitManager.RequestConnection(True)

          Return(New BooleanResult(True))

        Catch ex As Exception
          ' Any exception during registration becomes a failed result carrying the exception.
          Return(New BooleanResult(False, ex))
        Finally
          ' Release the lock
          If haveLock Then
            ' Runs on every exit from the Try, including the early return for an existing
            ' controller, so the semaphore is never left held.
            stationSplitManager.SplitControllerLockSemaphore.Release()
          End If
        End Try
      End Using
    End Function


  End Class


End Namespace
