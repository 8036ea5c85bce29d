' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' favourites (cart sets) members the playout engine's Web API favourites controller (part 001)
' calls. The personal and shared set lists are the set files in their folders (ResMediaFavourites.vb),
' there are no network sets, and a set's items are read from its file as Playout6dHubFavourites.vb
' writes it. Playing or cueing an item goes to a free player of the media engine stand-in, which has none.
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6

    ''' <summary>One set in a list of favourites sets: its title and the file it is kept in.</summary>
    Public Class FavouritesSetListItem
        Public Property Title As String = ""
        Public Property Filename As String = ""
    End Class

    ''' <summary>An item of a favourites set: its place in the set and its media item.</summary>
    Public Class FavouriteItemViewModel
        Public Property FavouriteIndex As Integer
        Public Property ParentSet As FavouritesSet
        Public Property MediaItem As MyriadMediaEngineCore6.MediaItem

        Public ReadOnly Property MediaId As Integer
            Get
                Return If(MediaItem?.MediaId, 0)
            End Get
        End Property

        ''' <summary>An item of the kind given (a media item for a favourite played from outside a set).</summary>
        Public Sub New(favouriteIndex As Integer, itemType As DbCoreShared.FavouritesTypeEnum, mediaItem As MyriadMediaEngineCore6.MediaItem)
            Me.FavouriteIndex = favouriteIndex
            Me.ItemType = itemType
            Me.MediaItem = mediaItem
        End Sub
    End Class

    Partial Public Class FavouritesSet
        Public Property SetsType As DbCoreShared.FavouritesTypeEnum
        Public Property MyriadDatabase As MyriadDatabase
        Public Property StationId As Integer
        Public Property Filename As String = ""

        Public Sub New()
        End Sub

        Public Sub New(setsType As DbCoreShared.FavouritesTypeEnum, database As MyriadDatabase, stationId As Integer)
            Me.SetsType = setsType
            MyriadDatabase = database
            Me.StationId = stationId
        End Sub

        ''' <summary>Takes the set's name from its file, and its items from the file as SaveToFile wrote it (none when there is no file).</summary>
        Public Function LoadFromFileAsync(filename As String) As Task(Of GaldeLio.Common6.BooleanResult)
            Me.Filename = If(filename, "")
            Name = IO.Path.GetFileNameWithoutExtension(Me.Filename)
            ReadSavedItems()
            Return Task.FromResult(New GaldeLio.Common6.BooleanResult(True))
        End Function
    End Class

    Partial Public Class FavouritesModel

        Public ReadOnly Property PersonalSets As New FavouritesSetList
        Public ReadOnly Property SharedSets As New FavouritesSetList
        ''' <summary>Nothing: no network sets are reached from here.</summary>
        Public ReadOnly Property NetworkSets As FavouritesSetList

        Private Function QuickPlayParamsFor(item As FavouriteItemViewModel) As QuickPlayParams
            Return New QuickPlayParams(MediaEngine, item.MediaItem, QuickPlayMediaModeEnum.Normal, MediaEngCoreShared.PlayMediaSourceEnum.User, PlayerOrderSettings.ItemTypesEnum.QuickPlay)
        End Function

        ''' <summary>Plays the item on a free player; Nothing when there is none.</summary>
        Public Function PlayFavouriteAsync(item As FavouriteItemViewModel, playMode As FavouritesPreferences.PlayModeEnum, silentMode As Boolean) As Task(Of MediaPlayerBase)
            If item?.MediaItem Is Nothing Then Return Task.FromResult(Of MediaPlayerBase)(Nothing)
            Return PlayoutCoreShared.QuickPlayMediaItemAsync(QuickPlayParamsFor(item), silentMode)
        End Function

        ''' <summary>Cues the item on a free player; Nothing when there is none.</summary>
        Public Async Function CueFavouriteAsync(item As FavouriteItemViewModel, playMode As FavouritesPreferences.PlayModeEnum, silentMode As Boolean) As Task(Of MediaPlayerBase)
            If item?.MediaItem Is Nothing Then Return Nothing
            Dim engine = Await PlayoutCoreShared.QuickCueMediaItemAsync(QuickPlayParamsFor(item), silentMode)
            Return engine?.MediaPlayers.Players.Values.FirstOrDefault(Function(p) p.State.MediaItem Is item.MediaItem)
        End Function

    End Class

End Namespace
