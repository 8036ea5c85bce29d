' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the news
' contract member that part 005's media piece ConnectionSr-Media.ImportTransportFile implements. Declarations only.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadRemote6.Core.News

    Partial Public Interface INewsSr
        Function CloseNewsDatabase() As Task(Of VoidResult)
    End Interface

End Namespace
