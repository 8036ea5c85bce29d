' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' profile's file locations held by the database base class, as part 009 reads them through
' DirectCast(MyriadDatabase, MyriadDatabaseBase).FileLocations. MyriadDatabase sets them.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabaseBase

        Protected _FileLocations As SharedSettings.FileLocationsClass

        Public ReadOnly Property FileLocations As SharedSettings.FileLocationsClass
            Get
                Return _FileLocations
            End Get
        End Property

    End Class

End Namespace
