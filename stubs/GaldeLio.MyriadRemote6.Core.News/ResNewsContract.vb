' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' news contract (INewsSr) of the remote edit hub, with the members part 005's hub implements against
' it; its calls carry part 009's news types. Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources

Namespace GaldeLio.MyriadRemote6.Core.News

    Partial Public Interface INewsSr
        Function NormaliseMediaItem(mediaId As Integer) As BooleanResult
        Function SearchNewsBulletins(params As SearchStoriesParams) As Task(Of INewsDatabase.SearchNewsBulletinsResults)
        Function ReadNewsBulletinCategories() As Task(Of ObjectResult(Of List(Of Category)))
        Function GetNewsCategoryIcons() As Task(Of ObjectResult(Of Dictionary(Of String, Byte())))
        Function GetNewsDatabaseCompatibilityLevel() As EnumResult(Of INewsSr.NewsDatabaseCompatibilityLevelEnum)
        Function GetNewNewsStory() As ObjectResult(Of Story)
        Function GetTemplateInfoFromFile(file As String, defaultName As String, locationType As NewsTemplateLocationTypeEnum) As SourceTemplateInfo
    End Interface

End Namespace
