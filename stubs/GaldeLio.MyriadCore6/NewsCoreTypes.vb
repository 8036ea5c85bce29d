' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the media
' enums that part 009 (the news library) uses.
Namespace GaldeLio.MyriadCore6

    Public Enum ContentExistsEnum
        Unknown = 0
        Exists = 1
        OK = 1
        Missing = 2
    End Enum

    <Flags>
    Public Enum MediaItemAdditionalInfoEnum
        None = 0
        Notes = 1
        All = &HFFFF
    End Enum

    Public Enum MediaContentTypesEnum
        Unknown = 0
        News = 1
        Talk = 2
    End Enum

End Namespace
