' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' favourites sets as the remote edit server (part 005) lists, adds and renames them. Each list has
' its folder -- the user's personal sets and the station's shared sets under the profile's data folder
' (the temporary folder when none is set) -- and holds the set files found there (written as
' Playout6dHubFavourites.vb saves them). A signed-in user may edit the personal and shared sets (no
' per-set permissions are stored here).
Imports System.IO
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class FavouritesSetList

        ''' <summary>The folder the list's sets are kept under ("" when the list has none).</summary>
        Public Property BaseDirectory As String = ""

        Private _Items As New List(Of FavouritesSetListItem)

        ''' <summary>The sets: the set files under BaseDirectory, read afresh each time, by title.</summary>
        Public Property Items As List(Of FavouritesSetListItem)
            Get
                If BaseDirectory > "" Then
                    Dim files = If(Directory.Exists(BaseDirectory), Directory.GetFiles(BaseDirectory, "*.xml"), {})
                    _Items = files.OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase).
                        Select(Function(f) New FavouritesSetListItem With {.Title = Path.GetFileNameWithoutExtension(f), .Filename = f}).ToList
                End If
                Return _Items
            End Get
            Set(value As List(Of FavouritesSetListItem))
                _Items = value
            End Set
        End Property

    End Class

    Partial Public Class FavouritesModel

        ''' <summary>Points the set lists at their folders (Favourites\Personal\{login} and Favourites\Shared\Station{id}) and gives a signed-in user the right to edit them.</summary>
        Private Sub SetSetFolders()
            Dim root = SharedSettings?.FileLocations?.Data
            If String.IsNullOrWhiteSpace(root) Then root = Path.GetTempPath()
            root = Path.Combine(root, "Favourites")
            PersonalSets.BaseDirectory = Path.Combine(root, "Personal", ___BRGeneral.SanitiseFilename(If(CurrentUser?.LoginName, "User"), ""))
            SharedSets.BaseDirectory = Path.Combine(root, "Shared", $"Station{StationId}")
            CanEditPersonalSets = CurrentUser IsNot Nothing
            CanEditSharedSets = CurrentUser IsNot Nothing
        End Sub

        ''' <summary>Gives the set the new title (its file name); fails when there is no set or the title is taken.</summary>
        Public Function RenameSet(item As FavouritesSetListItem, newTitle As String) As BooleanResult
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Filename) Then Return New BooleanResult(False, "The favourites set could not be found.")
            Dim target = Path.Combine(Path.GetDirectoryName(item.Filename), ___BRGeneral.SanitiseFilename(newTitle, "") & Path.GetExtension(item.Filename))
            If File.Exists(target) Then Return New BooleanResult(False, "There is already a favourites set with that name.")
            If File.Exists(item.Filename) Then File.Move(item.Filename, target)
            Return New BooleanResult(True)
        End Function

    End Class

End Namespace
