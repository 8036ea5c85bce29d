' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: what part
' 001's hub PlayoutManager asks of favourites sets: items by index and reference, set titles, and a
' set's item changed and saved. The set file's format is the maker's, so a saved set's items are
' kept in memory by file name (in this process) and read back when that file is loaded; no file is
' written. Editing sets is allowed only where the model's rights say so (none are given here).
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class FavouritesSetListItem
        Public Property ItemReference As Integer
        ''' <summary>The set's items that are fixed in it.</summary>
        Public Property StaticItems As New List(Of FavouriteItemViewModel)
    End Class

    Partial Public Class FavouriteItemViewModel

        Public Property ItemReference As Integer

        ''' <summary>The item's place in its set (the same number as FavouriteIndex).</summary>
        Public Property FavouritesIndex As Integer
            Get
                Return FavouriteIndex
            End Get
            Set(value As Integer)
                FavouriteIndex = value
            End Set
        End Property

        Public Property ItemType As DbCoreShared.FavouritesTypeEnum

    End Class

    Partial Public Class FavouritesSet

        Friend Shared ReadOnly _SavedItems As New Concurrent.ConcurrentDictionary(Of String, List(Of FavouriteItemViewModel))(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property SetNumber As Integer

        ''' <summary>The set's title (the same text as Name).</summary>
        Public Property Title As String
            Get
                Return Name
            End Get
            Set(value As String)
                Name = value
            End Set
        End Property

        Public Sub New(setsType As DbCoreShared.FavouritesTypeEnum, database As MyriadDatabase, stationId As Integer, setNumber As Integer)
            Me.New(setsType, database, stationId)
            _SetNumber = setNumber
        End Sub

        ''' <summary>Puts the media item at the index (1-based); Nothing empties it.</summary>
        Public Sub SetFavourite(favouriteIndex As Integer, mediaItem As MyriadMediaEngineCore6.MediaItem)
            FavouritesList.RemoveAll(Function(f) f.FavouriteIndex = favouriteIndex)
            If mediaItem IsNot Nothing Then FavouritesList.Add(New FavouriteItemViewModel(favouriteIndex, DbCoreShared.FavouritesTypeEnum.MediaItem, mediaItem) With {.ParentSet = Me})
            FavouritesList.Sort(Function(a, b) a.FavouriteIndex.CompareTo(b.FavouriteIndex))
        End Sub

        ''' <summary>Keeps the set's items for the file; False without a file name.</summary>
        Public Function SaveToFile(filename As String) As BooleanResult
            If String.IsNullOrWhiteSpace(filename) Then Return New BooleanResult(False, "No file name")
            Me.Filename = filename
            _SavedItems(filename) = FavouritesList.Select(Function(f) New FavouriteItemViewModel(f.FavouriteIndex, f.ItemType, f.MediaItem)).ToList
            Return New BooleanResult(True)
        End Function

        Private Sub ReadSavedItems()
            Dim saved As List(Of FavouriteItemViewModel) = Nothing
            If Filename <> "" AndAlso _SavedItems.TryGetValue(Filename, saved) Then
                FavouritesList = saved.Select(Function(f) New FavouriteItemViewModel(f.FavouriteIndex, f.ItemType, f.MediaItem) With {.ParentSet = Me}).ToList
            End If
        End Sub

    End Class

    Partial Public Class FavouritesModel
        ''' <summary>Whether the user may edit personal / shared sets; not granted unless set.</summary>
        Public Property CanEditPersonalSets As Boolean
        Public Property CanEditSharedSets As Boolean
    End Class

End Namespace
