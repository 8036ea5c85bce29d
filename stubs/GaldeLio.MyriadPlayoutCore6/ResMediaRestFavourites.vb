' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): a
' favourites set deleted, as the remote edit server's media pieces (part 005, ConnectionSr-Media.IlmSearchAndImport)
' delete one -- from the personal or shared list ResMediaFavourites.vb keeps, by its title.
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class FavouritesModel

        ''' <summary>Deletes the set with the title from the personal or shared list (its file); fails when the list holds no such set.</summary>
        Public Function DeleteSet(setType As DbCoreShared.FavouritesTypeEnum, title As String, silentMode As Boolean) As BooleanResult
            Dim list = If(setType = DbCoreShared.FavouritesTypeEnum.Personal, PersonalSets, If(setType = DbCoreShared.FavouritesTypeEnum.SharedSets, SharedSets, Nothing))
            Dim item = list?.Items.FirstOrDefault(Function(i) String.Equals(i.Title, title, StringComparison.OrdinalIgnoreCase))
            If item Is Nothing Then Return New BooleanResult(False, "The favourites set could not be found.")
            If File.Exists(item.Filename) Then File.Delete(item.Filename)
            Return New BooleanResult(True)
        End Function

    End Class

End Namespace
