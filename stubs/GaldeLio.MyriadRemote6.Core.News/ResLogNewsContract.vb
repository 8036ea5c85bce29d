' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the news
' contract member (INewsSr) that part 005's schedule pieces of ConnectionSr implement, with the
' signature of its implementation. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports System.Threading.Tasks

Namespace GaldeLio.MyriadRemote6.Core.News

    Partial Public Interface INewsSr
        Function GetNewsDatabaseSettings() As Task(Of ObjectResult(Of NewsDatabaseSettings))
    End Interface

End Namespace
