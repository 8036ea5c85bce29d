' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' client callback part 005's news pieces make when a news item changes, and the kind of change.
' Declarations only.
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface ICallbackSr
        Enum NewsItemChangeTypeEnum
            Updated
            Deleted
        End Enum

        Sub NewsItemChangeNotification(reference As Long, itemType As News.Enums.NewsItemTypeEnum, changeType As NewsItemChangeTypeEnum, item As News.NewsItemBase)
    End Interface

End Namespace
