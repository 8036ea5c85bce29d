' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry): an
' attribute type names its kind, as part 005's station pieces list the attribute types.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class AttributeTypeInfo
        Public Property AttributeType As AttributesTypeEnum
    End Class

End Namespace
