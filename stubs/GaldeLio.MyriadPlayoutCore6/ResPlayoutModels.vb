' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' favourites model and the time-in-words provider that the remote edit server (part 005) keeps per
' connection. Plain data: a favourites model made here holds no sets until one is written.
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6

    Partial Public Class FavouritesModel

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public Property SharedSettings As SharedSettings

        Public Sub New(database As MyriadDatabase, sharedSettings As SharedSettings)
            _MyriadDatabase = database
            _SharedSettings = sharedSettings
        End Sub

    End Class

    Partial Public Class TimeAsWords
    End Class

End Namespace
