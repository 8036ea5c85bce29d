' Two asynchronous PlayoutManager operations read a whole favourites set and change one item in
' it, both working on the application's Favourites model. Each first checks authentication and
' that the model exists. It then finds the set's list entry by a case-insensitive title match
' inside the personal, shared or network collection, and loads that entry's file through a new
' FavouritesSet. Network sets are not loaded from a file: they are built in memory from the list
' entry's static items. Changing an item also checks edit rights, looks up the media item, updates
' the slot and saves the set back to its file.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayout6d.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports System.Threading.Tasks

Namespace Connections.SignalR
Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager


#Region "Favourites Methods"

#Region "private database access methods"

#End Region

#Region "old methods"
#End Region

#Region "new methods"
#End Region

#Region "public access methods"

#Region "read sets"

    ''' <summary> Reads a Favourites Set from the database or file (as appropriate depending on the DM setting) </summary>
    ''' <returns> Returns the <see cref="MyriadPlayoutCore6.FavouritesSet"> Favourites Set </see></returns>
    Public Async Function FavouritesReadSet(setsType As FavouritesTypeEnum, title As String) As Task(Of ObjectResult(Of FavouritesSet)) Implements IPlayoutManager.FavouritesReadSet

        ' Returns the matching set wrapped in an ObjectResult, or an ObjectResult holding a
        ' message when the caller is not authenticated, the model is missing or loading fails.
        ' Some paths return Nothing instead, so callers must handle a null task result as well as
        ' a failed one.
        Const DebugThis As DebugMode = DebugMode.Function
        EnterMethod(DebugThis, , "FavouritesReadSet")

        If Not Me.IsAuthenticated Then

            ' Awaiting an already completed task goes on at once, so this early exit does not
            ' suspend.
            Await Task.CompletedTask
            ExitMethod(DebugThis, GeneralResources.NotAuthenticatedText, "FavouritesReadSet")
            Return New ObjectResult(Of FavouritesSet)(Nothing, GeneralResources.NotAuthenticatedText)
        End If


        If My.Application.Favourites Is Nothing Then

            ExitMethod(DebugThis, "no Favourites model", "FavouritesReadSet")
            Return New ObjectResult(Of FavouritesSet)(Nothing, FavouritesResources.NoFavouritesFoundText)
        End If

        ' This stays Nothing unless the Select below finds a title match; the check after the
        ' Select depends on that.
        Dim setListItem As FavouritesSetListItem = Nothing
        With My.Application.Favourites

            Select Case setsType

                Case FavouritesTypeEnum.Personal

                    ' Titles match with OrdinalIgnoreCase, so "Morning" and "MORNING" find the
                    ' same set, and the first match wins if titles repeat.
                    setListItem = .PersonalSets.Items.FirstOrDefault(Function(f As FavouritesSetListItem) String.Compare(f.Title, title, StringComparison.OrdinalIgnoreCase) = 0)

                Case FavouritesTypeEnum.Shared

                    setListItem = .SharedSets.Items.FirstOrDefault(Function(f As FavouritesSetListItem) String.Compare(f.Title, title, StringComparison.OrdinalIgnoreCase) = 0)

                Case FavouritesTypeEnum.Network

                    If .NetworkSets Is Nothing Then

                        ' this means there is no network set and is not an error
                        ExitMethod(DebugThis, "No Network Sets", "FavouritesReadSet")
                        Return Nothing
                    Else
                        ' If no network title matches, control leaves the Select with setListItem
                        ' still Nothing and the method returns Nothing below.
                        setListItem = .NetworkSets.Items.FirstOrDefault(Function(f As FavouritesSetListItem) String.Compare(f.Title, title, StringComparison.OrdinalIgnoreCase) = 0)
                        If setListItem IsNot Nothing Then

                            ExitMethod(DebugThis, "Returning  Sets", "FavouritesReadSet")

                            ' The network set gets no database, and a negative selected station id
                            ' is clamped to 0.
                            Dim networkSet As New FavouritesSet(FavouritesTypeEnum.Network, Nothing, Max(Me.GetSelectedStationId, 0), 0) With {.Title = title}

                            For i As Integer = 1 To networkSet.FavouritesList.Count

                                ' Each slot first gets a default reference from a stride of 20 per
                                ' set. For a list entry with ItemReference 3, slot 1 gets (3 - 1)
                                ' * 20 + 1 = 41 and slot 5 gets 45.
                                networkSet.FavouritesList(i - 1).ItemReference = (setListItem.ItemReference - 1) * 20 + i
                            Next

                            ' the enumerator will go through the actual ones provided
                            For Each instance As FavouriteItemViewModel In setListItem.StaticItems

                                ' FavouriteIndex is 1-based, so 0 or a negative value means the
                                ' static item has no slot and is skipped.
                                If instance.FavouriteIndex > 0 Then

                                    ' A static item overwrites the default media and reference of
                                    ' its slot; slots with no static item keep the computed
                                    ' reference.
                                    With networkSet.FavouritesList(instance.FavouriteIndex - 1)

                                        .MediaItem = instance.MediaItem
                                        .ItemReference = instance.ItemReference
                                    End With
                                End If
                            Next

                            ExitMethod(DebugThis, "Returning Network Set", "FavouritesReadSet")

                            Return New ObjectResult(Of FavouritesSet)(networkSet)
                        End If
                    End If

                Case Else

                    ExitMethod(DebugThis, "Unknown Set Type", "FavouritesReadSet")
                    Return Nothing
            End Select
        End With

        ' did we find the file
        If setListItem Is Nothing Then

            ' An unmatched title returns Nothing rather than an error result, so "not found" and
            ' "no network sets" look the same to callers.
            Return Nothing
        End If

        ' try and load this file

        Dim newSet As New FavouritesSet(setsType, My.Application.MyriadDatabase, Max(Me.GetSelectedStationId, 0))

        ' Personal and shared sets are read from the file named by the list entry, with the
        ' current database and clamped station id.
        Dim result As BooleanResult = Await newSet.LoadFromFileAsync(setListItem.Filename)
        ' When result is Nothing, result?.Result = False gives Nothing, which If treats as false,
        ' so a null load result counts as success.
        If result?.Result = False Then

            ' this is an error loading the file
            ExitMethod(DebugThis, $"Favourites Set '{title}' could not be loaded", "FavouritesReadSet")
            ' The failed BooleanResult is cast to ResultBase so the ObjectResult is built from the
            ' load result instead of from a set.
            Return New ObjectResult(Of FavouritesSet)(DirectCast(result, ResultBase))
        End If

        ExitMethod(DebugThis, "Returning  Sets", "FavouritesReadSet")

        Return New ObjectResult(Of FavouritesSet)(newSet)

    End Function


#End Region

#Region "set or delete items"

    ''' <summary> Sets or deletes a Favourite item </summary>
    ''' <returns> Returns a <see cref="Common6.BooleanResult"/> object indicating success and any error message</returns>
    Public Async Function FavouritesSetItem(
                        setType As FavouritesTypeEnum,
                        title As String,
                        favouriteIndex As Integer,
                        mediaId As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.FavouritesSetItem

        ' Loads the named personal or shared set from its file, puts a media item into one slot or
        ' clears it, and saves the file. Every failure before the save comes back as a
        ' BooleanResult with a message.
        Const DebugThis As DebugMode = DebugMode.Function
        EnterMethod(DebugThis, , "FavouritesSetItem")

        ' A blank title is rejected before the metrics event and the authentication check, so no
        ' event is tracked for it.
        If String.IsNullOrWhiteSpace(title) Then

            Await Task.CompletedTask
            ExitMethod(DebugThis, "No title specified", "FavouritesSetItem")
            Return New BooleanResult(False, PlayoutStringResources.FavouritesSetTitleNotSpecifiedText)
        End If

        ' CStr on the enum records the set type as its numeric value. The title is not part of the
        ' tracked properties.
        MetricsWatcher.TrackEvent("FavouritesSetItem",
                         Metrics.GetPropertiesFromPairsArray(
                                     {
                                        "setType", CStr(setType),
                                        "favouriteIndex", CStr(favouriteIndex),
                                        "mediaId", mediaId.ToString
                                        }), Nothing)

        If Not Me.IsAuthenticated Then

            ExitMethod(DebugThis, GeneralResources.NotAuthenticatedText, "FavouritesSetItem")
            Return New BooleanResult(False, GeneralResources.NotAuthenticatedText)
        End If

        If My.Application.Favourites Is Nothing Then

            ExitMethod(DebugThis, "no Favourites model", "FavouritesSetItem")
            Return New BooleanResult(False, FavouritesResources.NoFavouritesText)
        End If

        Dim setListItem As FavouritesSetListItem = Nothing
        With My.Application.Favourites

            Select Case setType

                Case FavouritesTypeEnum.Personal

                    ' Edit rights are checked before the title lookup, so a caller without rights
                    ' gets the permission message even when the title does not exist.
                    If Not .CanEditPersonalSets Then

                        ExitMethod(DebugThis, PlayoutStringResources.NotAllowedToEditPersonalSetsText, "FavouritesSetItem")
                        Return New BooleanResult(False, PlayoutStringResources.NotAllowedToEditPersonalSetsText)
                    Else

                        setListItem = .PersonalSets.Items.FirstOrDefault(Function(f As FavouritesSetListItem) String.Compare(f.Title, title, StringComparison.OrdinalIgnoreCase) = 0)

                        If setListItem Is Nothing Then

                            ExitMethod(DebugThis, String.Format("Personal Set '{0}' not found", title), "FavouritesSetItem")
                            Return New BooleanResult(False, String.Format(PlayoutStringResources.PersonalSetValueCouldNotBeFoundText, title))
                        End If

                    End If

                Case FavouritesTypeEnum.Shared

                    If Not .CanEditSharedSets Then

                        ExitMethod(DebugThis, "not allowed to edit Shared Sets", "FavouritesSetItem")
                        Return New BooleanResult(False, PlayoutStringResources.NotAllowedToEditSharedSetsText)
                    Else

                        setListItem = .SharedSets.Items.FirstOrDefault(Function(f As FavouritesSetListItem) String.Compare(f.Title, title, StringComparison.OrdinalIgnoreCase) = 0)

                        If setListItem Is Nothing Then

                            ExitMethod(DebugThis, String.Format("Shared Set '{0}' not found", title), "FavouritesSetItem")
                            Return New BooleanResult(False, String.Format(PlayoutStringResources.SharedSetValueCouldNotBeFoundText, title))
                        End If

                    End If

                ' Network sets and any other type cannot be edited through this method.
                Case Else

                    ExitMethod(DebugThis, "not allowed", "FavouritesSetItem")
                    Return New BooleanResult(False, PlayoutStringResources.NotAllowedToEditThatSetTypeText)

            End Select

        End With

        ' A matched set whose Filename is blank is reported as not found, because there is nothing
        ' to load or save.
        If setListItem Is Nothing OrElse String.IsNullOrWhiteSpace(setListItem.Filename) Then

            ExitMethod(DebugThis, $"Favourites Set '{title}' not found", "FavouritesSetItem")
            Return New BooleanResult(False, String.Format(FavouritesResources.FavouritesSetValueNotFoundErrorText, title))
        End If

        Dim newSet As New FavouritesSet(setType, My.Application.MyriadDatabase, Max(Me.GetSelectedStationId, 0))

        Dim result As BooleanResult = Await newSet.LoadFromFileAsync(setListItem.Filename)
        ' A null load result passes here just as in FavouritesReadSet, and the method goes on to
        ' update the set.
        If result?.Result = False Then

            ' this is an error loading the file
            ExitMethod(DebugThis, $"Favourites Set '{title}' could not be loaded", "FavouritesSetItem")
            Return New BooleanResult(DirectCast(result, ResultBase))
        End If

        ' A mediaId of 0 or less skips the database read and passes Nothing to SetFavourite, which
        ' is how a slot is deleted rather than set.
        Dim mediaItem As MediaItem = If(mediaId <= 0, Nothing, My.Application.MyriadDatabase.Media.ReadItem(mediaId, Max(Me.GetSelectedStationId, 0), MediaItemAdditionalInfoEnum.None, True, True))
        newSet.SetFavourite(favouriteIndex, mediaItem)

        ' The set is saved back to its own Filename after the load. The save's BooleanResult
        ' becomes the method's result, so a save failure reaches the caller.
        result = newSet.SaveToFile(newSet.Filename)

        ExitMethod(DebugThis, String.Concat("result: ", If(result Is Nothing, Nothing, result.ToString)), "FavouritesSetItem")

        Return result

    End Function

#End Region

#End Region

#End Region


End Class
End Namespace
