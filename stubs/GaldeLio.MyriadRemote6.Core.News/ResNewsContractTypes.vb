' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' news contract's compatibility levels, as part 005's hub reports them. Plain data.
Namespace GaldeLio.MyriadRemote6.Core.News

    Partial Public Interface INewsSr

        Enum NewsDatabaseCompatibilityLevelEnum
            Unconnected = 0
            Connected = 1
        End Enum

    End Interface

End Namespace
