' Lets remote SignalR clients play or cue a favourite and start a favourites split group. The two
' favourite methods share one flow: authenticate, require the application Favourites model,
' resolve a FavouriteItemViewModel from the current set, and otherwise fall back to a database
' media item. The item then goes to the model's PlayFavouriteAsync or CueFavouriteAsync, and the
' player's Reference is returned. The split group method checks that network sets and a split
' manager connection exist, then passes it an action event. Failures come back as results carrying
' resource text rather than as exceptions.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.EncoderSplit
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6.FavouritesPreferences
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.Favourites
Imports GaldeLio.MyriadPlayoutCore6.EncoderSplit
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports Microsoft.AspNet.SignalR

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

#Region "Favourites"

    ''' <summary>
    ''' Play a Favourites item
    ''' </summary>
    ''' <param name="favouriteIndex">Favourite index</param>
    ''' <param name="mediaId"></param>
    ''' <param name="playMode"></param>
    ''' <returns>new channelId associated with playFavouriteItem if successful. < 1 on error</returns>
    Public Async Function FavouritesPlayItem(favouriteIndex As Integer, mediaId As Integer, playMode As PlayModeEnum) As Task(Of IntegerResult) Implements IPlayoutManager.FavouritesPlayItem

#If DEBUG Then
        ' The Favourites debug mode is set before DMethodEnter so that this method's enter and
        ' exit trace calls run under it.
        _DebugMode = DebugMode.Favourites
        DMethodEnter()
#End If

        ' The event is tracked before the authentication check, so rejected calls are counted too.
        MetricsWatcher.TrackEvent("FavouritesPlayItem", GetPropertiesFromPairsArray({"favouriteIndex", favouriteIndex, "mediaId", mediaId.ToString()}))

        If Not IsAuthenticated() Then
#If DEBUG Then
            DMethodExit(GeneralResources.NotAuthenticatedText)
#End If
            ' Reference 0 marks failure, matching the documented "< 1 on error" return.
            Return New IntegerResult(0, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application.Favourites Is Nothing Then
#If DEBUG Then
            DMethodExit("no Favourites model")
#End If
            Return New IntegerResult(0, FavouritesResources.NoFavouritesText)
        End If

        ' The model is read once into a local, so every later step in this call uses the same
        ' instance.
        Dim favouritesModel = My.Application.Favourites
        Dim fi As FavouriteItemViewModel = Nothing
        If favouritesModel.CurrentSet IsNot Nothing Then
            ' find FavouritesItem by favouriteIndex or mediaId otherwise use mediaId as a mediaItem if mediaId is in the app Windows Media folder
            If favouriteIndex > 0 Then
                ' A mediaId of 0 acts as a wildcard here. For example, favouriteIndex 3 with
                ' mediaId 0 takes the first item at index 3, while favouriteIndex 3 with mediaId
                ' 42 needs both to match.
                fi = favouritesModel.CurrentSet.FavouritesList.FirstOrDefault(Function(f) f.FavouritesIndex = favouriteIndex AndAlso (mediaId = 0 OrElse f.MediaId = mediaId))
            ElseIf mediaId > 0 Then
                ' This branch is reached only when favouriteIndex is 0 or less. If both values are
                ' 0 or less, fi stays Nothing and the media fallback below handles the request.
                fi = favouritesModel.CurrentSet.FavouritesList.FirstOrDefault(Function(f) f.MediaId = mediaId)
            End If

            ' Any match whose media differs from a non-zero mediaId is rejected, so the requested
            ' media always takes precedence over a favourite slot.
            If fi IsNot Nothing AndAlso mediaId <> 0 AndAlso fi.MediaId <> mediaId Then
                fi = Nothing
            End If
        End If

        If fi Is Nothing Then
            ' find mediaItem only
            Dim mediaItem = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
            If mediaItem Is Nothing Then
#If DEBUG Then
                DMethodExit("mediaItem not found")
#End If
                Return New IntegerResult(0, PlayoutStringResources.MediaitemNotFoundText)
            End If

            ' The media item is wrapped as a MediaItem-type favourite under the caller's
            ' favouriteIndex, so it follows the same play path as a stored favourite.
            fi = New FavouriteItemViewModel(favouriteIndex, FavouritesTypeEnum.MediaItem, mediaItem)
        End If

        Dim player = Await favouritesModel.PlayFavouriteAsync(fi, playMode, True)

        ' A Nothing player from the model is the only failure signal checked after the play call.
        If player Is Nothing Then
#If DEBUG Then
            DMethodExit("failed to play")
#End If
            Return New IntegerResult(0, CommandResources.PlayerFailedToPlayText)
        End If
#If DEBUG Then
        DMethodExit("played in " & player.Reference)
#End If
        ' The player's Reference is returned to the client as the channel id for the started item.
        Return New IntegerResult(player.Reference)
    End Function


    ''' <summary>
    ''' Cue a Favourites item
    ''' </summary>
    ''' <param name="favouriteIndex">Favourite index</param>
    ''' <param name="mediaId"></param>
    ''' <param name="playMode"></param>
    ''' <returns>new channelId associated with playFavouriteItem if successful. < 1 on error</returns>
    Public Async Function FavouritesCueItem(favouriteIndex As Integer, mediaId As Integer, playMode As PlayModeEnum) As Task(Of IntegerResult) Implements IPlayoutManager.FavouritesCueItem

#If DEBUG Then
        ' The Favourites debug mode is set before DMethodEnter so that this method's enter and
        ' exit trace calls run under it.
        _DebugMode = DebugMode.Favourites
        DMethodEnter()
#End If

        MetricsWatcher.TrackEvent("FavouritesCueItem", GetPropertiesFromPairsArray({"favouriteIndex", favouriteIndex, "mediaId", mediaId.ToString()}))

        If Not IsAuthenticated() Then
#If DEBUG Then
            DMethodExit(GeneralResources.NotAuthenticatedText)
#End If
            Return New IntegerResult(0, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application.Favourites Is Nothing Then
#If DEBUG Then
            DMethodExit("no Favourites model")
#End If
            Return New IntegerResult(0, FavouritesResources.NoFavouritesText)
        End If

        Dim favouritesModel = My.Application.Favourites
        Dim fi As FavouriteItemViewModel = Nothing
        If favouritesModel.CurrentSet IsNot Nothing Then
            ' find FavouritesItem by favouriteIndex or mediaId otherwise use mediaId as a mediaItem if mediaId is in the app Windows Media folder
            If favouriteIndex > 0 Then
                ' The lookup rules are the same as in FavouritesPlayItem: a mediaId of 0 acts as a
                ' wildcard, and a non-zero mediaId must match.
                fi = favouritesModel.CurrentSet.FavouritesList.FirstOrDefault(Function(f) f.FavouritesIndex = favouriteIndex AndAlso (mediaId = 0 OrElse f.MediaId = mediaId))
            ElseIf mediaId > 0 Then
                fi = favouritesModel.CurrentSet.FavouritesList.FirstOrDefault(Function(f) f.MediaId = mediaId)
            End If

            If fi IsNot Nothing AndAlso mediaId <> 0 AndAlso fi.MediaId <> mediaId Then
                fi = Nothing
            End If
        End If

        ' An unmatched request falls back to a database media item here, exactly as in the play
        ' path.
        If fi Is Nothing Then
            ' find mediaItem only
            Dim mediaItem = My.Application.MyriadDatabase.Media.ReadItem(mediaId, True)
            If mediaItem Is Nothing Then
#If DEBUG Then
                DMethodExit("mediaItem not found")
#End If
                Return New IntegerResult(0, PlayoutStringResources.MediaitemNotFoundText)
            End If

            fi = New FavouriteItemViewModel(favouriteIndex, FavouritesTypeEnum.MediaItem, mediaItem)
        End If

        ' Apart from this call and the failure text, this method is identical to
        ' FavouritesPlayItem, so any change to the lookup must be made in both.
        Dim player = Await favouritesModel.CueFavouriteAsync(fi, playMode, True)

        If player Is Nothing Then
#If DEBUG Then
            DMethodExit("failed to Cue")
#End If
            Return New IntegerResult(0, PlayoutStringResources.FailedToCueText)
        End If
#If DEBUG Then
        DMethodExit("played in " & player.Reference)
#End If

        ' The cueing player's Reference is returned as the channel id.
        Return New IntegerResult(player.Reference)
    End Function


#End Region

#Region "Favourites Playout Sets"

#Region "favouriteSplitGroups"

    ''' <summary>
    ''' Play a Favourites Split Group
    ''' </summary>
    ''' <param name="groupId"></param>
    ''' <returns></returns>
    Public Async Function FavouritesPlaySplitGroup(groupId As Integer, playMode As PlayModeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.FavouritesPlaySplitGroup
#If Debug Then
        _DebugMode = DebugMode.Favourites
        DMethodEnter()
#End If
        ' The tracked event name differs from the method name, which matters when filtering
        ' metrics.
        MetricsWatcher.TrackEvent("FavouritesPlaySplitGroupItem", GetPropertiesFromPairsArray({"groupId", groupId}))

        If Not IsAuthenticated() Then
#If Debug Then
            DMethodExit(GeneralResources.NotAuthenticatedText)
#End If
            ' A BooleanResult built from text represents failure, and the text is the reason given
            ' to the client.
            Return New BooleanResult(GeneralResources.NotAuthenticatedText)
        End If

        If My.Application.Favourites Is Nothing Then
#If Debug Then
            DMethodExit("no Favourites model")
#End If
            Return New BooleanResult(FavouritesResources.NoFavouritesText)
        End If

        ' check we have groups
        Dim favourites = My.Application.Favourites
        ' Only the presence of NetworkSets is checked; groupId is not validated against them at
        ' this point.
        If favourites.NetworkSets Is Nothing Then
#If Debug Then
            DMethodExit("no Favourites Split Groups")
#End If
            Return New BooleanResult(PlayoutStringResources.NoFavouritesSplitGroupsText)
        End If

        ' check we have a splitManager
        If favourites.SplitManagerConnection Is Nothing Then
#If Debug Then
            DMethodExit("Not connected to a Split Manager")
#End If
            ' A split group can be played only through the split manager connection, so a missing
            ' connection ends the call before any event is built.
            Return New BooleanResult(PlayoutStringResources.NotConnectedToSplitManagerText)
        End If

        ' trigger play group
        ' fake a SplitGroupActionEventArgs
        Dim re As New SplitGroupActionEventArgs(-1, SplitActionEventArgsBase.ActionTypeEnum.PlayGroup, groupId, -1, Date.UtcNow)
        ' The event carries the PlayGroup action, the requested groupId, -1 in both other id
        ' arguments and the current UTC time.
        Dim ret = Await favourites.SplitManagerConnection.PlaySplitGroupAsync(re)

        ' A False return from the split manager is reported with the same player-failed text used
        ' for favourites.
        If Not ret Then
#If Debug Then
            DMethodExit("failed to play")
#End If
            Return New BooleanResult(CommandResources.PlayerFailedToPlayText)
        End If
#If Debug Then
        DMethodExit("played")
#End If
        ' True is returned only when the split manager reported success.
        Return BooleanResult.TrueResult()
    End Function

#End Region

#End Region

End Class
End Namespace
