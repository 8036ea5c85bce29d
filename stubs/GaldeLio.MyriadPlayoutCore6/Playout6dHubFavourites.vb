' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: what part
' 001's hub PlayoutManager asks of favourites sets: items by index and reference, set titles, and a
' set's item changed and saved. The maker's set file format is not known here, so a set is saved to
' its file as plain XML of its own (each item's place, kind, media id and title) and read back from
' it: an item as the set's database holds it, else as saved. Editing sets is allowed only where the
' model's rights say so.
Imports System.Xml.Linq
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

        ''' <summary>Writes the set's items to the file (its folder made when missing); False without a file name or when it cannot be written.</summary>
        Public Function SaveToFile(filename As String) As BooleanResult
            If String.IsNullOrWhiteSpace(filename) Then Return New BooleanResult(False, "No file name")
            Try
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(filename)))
                Call New XElement("FavouritesSet", FavouritesList.Select(Function(f) New XElement("Item", New XAttribute("Index", f.FavouriteIndex), New XAttribute("Type", CInt(f.ItemType)),
                                                                                                   New XAttribute("MediaId", f.MediaId), New XAttribute("Title", If(f.MediaItem?.ItemTitle, ""))))).Save(filename)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
            Me.Filename = filename
            Return New BooleanResult(True)
        End Function

        Private Sub ReadSavedItems()
            If Filename = "" OrElse Not IO.File.Exists(Filename) Then Exit Sub
            FavouritesList = XElement.Load(Filename).Elements("Item").Select(Function(e) New FavouriteItemViewModel(CInt(e.@Index), CType(CInt(e.@Type), DbCoreShared.FavouritesTypeEnum),
                If(MyriadDatabase?.Media.ReadItem(CInt(e.@MediaId), StationId), New MyriadMediaEngineCore6.MediaItem With {.MediaId = CInt(e.@MediaId), .ItemTitle = e.@Title})) With {.ParentSet = Me}).ToList
        End Sub

    End Class

    Partial Public Class FavouritesModel
        ''' <summary>Whether the user may edit personal / shared sets; not granted unless set.</summary>
        Public Property CanEditPersonalSets As Boolean
        Public Property CanEditSharedSets As Boolean
    End Class

End Namespace
