' Serves the favourites part of a SignalR hub for remote clients. Each method finds the caller's
' remote connection by its SignalR connection id and stamps the message-received date. It then
' either answers from favourites data held on that connection or forwards the request to the
' playout location through the connection's playout remote manager client. Reading a set prefers
' local favourites data when there is any. Play and cue requests always go to the playout client.
' Exceptions are reported and returned inside the result object rather than thrown to the caller.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.External.Models
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadNewsDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.ConnectionShared
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadRemote6.Core
Imports GaldeLio.MyriadRemote6.Core.MyriadTasks
Imports GaldeLio.MyriadRemote6.Core.News
Imports Microsoft.AspNet.SignalR
Imports MediaItemViewModel = GaldeLio.MyriadPlayoutCore6.Connections.RES.MediaItemViewModel

Partial Public Class ConnectionSr : Inherits Hub(Of ICallbackSr) : Implements IConnectionSr, IAnalysisSr, IReportsSr, IImporterGroupsSr,
        IPlayoutManager, ICredentialsSr, IStationSr, IDatabaseSr, IMediaSr, ILogSr, IScheduleSr, IDirectorySr, ITasksSr, INewsSr, INewsSr6, IPlayHistorySr, ISecuritySr, ISessionSr, IFavouritesSr,
           IVoiceTracksSr, IOcpSr

#Region "IFavouritesSr"

    ''' <summary>
    ''' Returns the named set of the given type, or Nothing when no set matches the title, there are
    ''' no network sets, or the type is unknown. Callers must treat a Nothing return apart from a
    ''' result that carries an error.
    ''' </summary>
    Public Async Function FavouritesReadSet(setsType As DbCoreShared.FavouritesTypeEnum, title As String) _
        As Task(Of ObjectResult(Of FavouritesSet)) Implements IFavouritesSr.FavouritesReadSet

        ' Unlike the other methods, this constant is declared outside a DEBUG block, because the
        ' Finally clause calls ExitMethod2 in every build.
        Const DebugThisMethod As DebugMode = DebugMode.Full
        EnterMethod2(DebugThisMethod, "")

        Try

            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With RemoteConnection
                .UpdateMessageReceivedDate()

                ' With local favourites present, every branch below returns, so the playout client
                ' is not used for this request.
                If .Favourites IsNot Nothing Then

                    Dim Favourites = .Favourites

                    Dim SetsListItem As FavouritesSetListItem

                    Select Case setsType

                        Case DbCoreShared.FavouritesTypeEnum.Personal
                            SetsListItem = Favourites.PersonalSets.Items.FirstOrDefault(Function(setItem) setItem.Title = title)
                        Case DbCoreShared.FavouritesTypeEnum.Shared
                            SetsListItem = Favourites.SharedSets.Items.FirstOrDefault(Function(setItem) setItem.Title = title)
                        Case DbCoreShared.FavouritesTypeEnum.Network

                            ' Network sets can be absent, and that case returns Nothing straight
                            ' away.
                            If Favourites.NetworkSets Is Nothing Then
#If DEBUG Then
                                ExitMethod2(DebugThisMethod, "No Network Sets")
#End If
                                Return Nothing
                            End If

                            SetsListItem = Favourites.NetworkSets.Items.FirstOrDefault(Function(setItem) setItem.Title = title)

                            ' When no network set matches, control leaves the Select, and
                            ' SetsListItem is still Nothing, so the method returns Nothing further
                            ' down.
                            If SetsListItem IsNot Nothing Then
#If DEBUG Then
                                ExitMethod2(DebugThisMethod, "Returning  Sets")
#End If

                                ' The network set is built in memory rather than loaded from a
                                ' file, with no database and station number 0.
                                Dim NetworkFavourites As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.Network, Nothing, .StationId, 0) With {.Title = title}
                                Dim FavouritesCount = NetworkFavourites.FavouritesList.Count

                                ' Slot references run in blocks of 20 per set reference, worked
                                ' out as (ref - 1) * 20 + i. For example, with set reference 3,
                                ' slot 1 gets 41 and slot 5 gets 45.
                                For i = 1 To FavouritesCount
                                    NetworkFavourites.FavouritesList(i - 1).ItemReference = (SetsListItem.ItemReference - 1) * 20 + i
                                Next

                                ' Static items replace the default slot by their 1-based
                                ' FavouriteIndex, taking its media item and reference. Indexes of
                                ' 0 or less are skipped.
                                For Each item In SetsListItem.StaticItems
                                    If item.FavouriteIndex > 0 Then
                                        Dim f = NetworkFavourites.FavouritesList(item.FavouriteIndex - 1)
                                        f.MediaItem = item.MediaItem
                                        f.ItemReference = item.ItemReference
                                    End If
                                Next

#If DEBUG Then
                                ExitMethod2(DebugThisMethod, "Returning Network Set")
#End If

                                Return New ObjectResult(Of FavouritesSet)(NetworkFavourites)
                            End If

                        Case Else

#If DEBUG Then
                            ExitMethod2(DebugThisMethod, "Unknown Set Type")
#End If

                            Return Nothing

                    End Select

                    If SetsListItem IsNot Nothing Then

                        ' A negative station id is clamped to 0 before the set is loaded.
                        Dim FavouritesSet1 = New FavouritesSet(setsType, Favourites.MyriadDatabase, Max(Favourites.StationId, 0))
                        Dim loaded As BooleanResult = Await FavouritesSet1.LoadFromFileAsync(SetsListItem.Filename)
                        ' A failed load is returned as its own result base. If loaded is Nothing,
                        ' the comparison gives Nothing, which the If treats as false, so the set
                        ' is still returned.
                        If loaded?.Result = False Then Return New ObjectResult(Of FavouritesSet)(DirectCast(loaded, ResultBase))

#If DEBUG Then
                        ExitMethod2(DebugThisMethod, "Returning set")
#End If

                        Return New ObjectResult(Of FavouritesSet)(FavouritesSet1)

                    End If

                    Return Nothing

                End If

                ' Without local favourites, the request needs an open and connected playout
                ' client. Otherwise a result with an explanatory message and no set is returned.
                If .PlayoutRemoteManagerClient Is Nothing Then
                    Return New ObjectResult(Of FavouritesSet)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
                End If

                With .PlayoutRemoteManagerClient
                    If Not .IsConnected Then
                        Return New ObjectResult(Of FavouritesSet)(Nothing, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                    End If

                    ' The hub method is called by name, so this string and the argument order must
                    ' match what the playout location exposes.
                    Return Await .HubProxy.Invoke(Of ObjectResult(Of FavouritesSet))("FavouritesReadSet", setsType, title)
                End With

            End With

        Catch ex As Exception
            ' Any exception, including a failed connection lookup, is reported with the
            ' could-not-find-connection text. It is then returned inside the result.
            ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New ObjectResult(Of FavouritesSet)(ex)
        Finally
            ExitMethod2(DebugThisMethod, "")
        End Try

    End Function


    ''' <summary>
    ''' Asks the playout location to play a favourite slot with the given media and play mode. The
    ''' integer the playout returns is logged to the connection and passed back to the caller.
    ''' </summary>
    Public Async Function FavouritesPlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult) Implements IFavouritesSr.FavouritesPlayItem

#If DEBUG Then
        Const DebugThisMethod As DebugMode = DebugMode.Full
        EnterMethod2(DebugThisMethod, "")
#End If

        Try

            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With RemoteConnection

                ' Marks the connection as active before any early return, so even refused requests
                ' count as received messages.
                .UpdateMessageReceivedDate()

                If .PlayoutRemoteManagerClient Is Nothing Then
                    Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
                End If

                With .PlayoutRemoteManagerClient
                    If Not .IsConnected Then
                        Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                    End If

                    ' The log line formats the favourite index, media id and returned value into
                    ' the success text.
                    Dim Result As Integer = Await .FavouritesPlayItemAsync(favouriteIndex, mediaId, playMode)
                    RemoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.PlayFavouriteValueMediaSuccessText, favouriteIndex, mediaId, Result), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                    Return New IntegerResult(Result)
                End With

            End With
        Catch ex As Exception
            ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            ' Error results carry 0 as their value along with the exception.
            Return New IntegerResult(0, ex)
        Finally
#If DEBUG Then
            ExitMethod2(DebugThisMethod, "")
#End If
        End Try

    End Function

    ''' <summary>
    ''' Mirrors FavouritesPlayItem but cues the item instead of playing it, with the same connection
    ''' checks, logging and error handling.
    ''' </summary>
    Public Async Function FavouritesCueItem(favouriteIndex As Integer, mediaId As Integer, playMode As FavouritesPreferences.PlayModeEnum) As Task(Of IntegerResult) Implements IFavouritesSr.FavouritesCueItem

#If DEBUG Then
        Const DebugThisMethod As DebugMode = DebugMode.Full
        EnterMethod2(DebugThisMethod, "")
#End If

        Try

            Dim RemoteConnection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)

            With RemoteConnection

                .UpdateMessageReceivedDate()

                If .PlayoutRemoteManagerClient Is Nothing Then
                    Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectionToPlayoutLocationHasNotBeenOpenedText)
                End If

                With .PlayoutRemoteManagerClient
                    If Not .IsConnected Then
                        Return New IntegerResult(0, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NotCurrentlyConnectedToThePlayoutLocationText)
                    End If

                    ' The playout's returned integer is logged with the cue success text and then
                    ' returned.
                    Dim Result As Integer = Await .FavouritesCueItemAsync(favouriteIndex, mediaId, playMode)
                    RemoteConnection.AddToLog(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CueFavouriteMediaSuccessText, favouriteIndex, mediaId, Result), AppLogItemStruct.SourceTypeEnum.Remote, RemoteLogging.LoggingLevelEnum.Normal)
                    Return New IntegerResult(Result)
                End With

            End With
        Catch ex As Exception
            ReportError(Nothing, Core.My.Resources.RESStringResources.CouldntFindConnectionErrorText, ex, True, False)
            Return New IntegerResult(0, ex)
        Finally
#If DEBUG Then
            ExitMethod2(DebugThisMethod, "")
#End If
        End Try

    End Function

#End Region

End Class
