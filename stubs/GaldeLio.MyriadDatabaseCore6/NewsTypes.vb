' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' news data types (stories, bulletins, categories, send-to locations, settings, edit history) that
' part 009 (the news library) reads and writes, written plainly with the members it uses.
Namespace GaldeLio.MyriadDatabaseCore6.News

    Public MustInherit Class NewsItemBase
    End Class

    Public Class EditHistoryItem
    End Class

    Public Class HtmlFont
    End Class

    Public Class SearchNewsEditHistoryParams
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.Enums

    Public Enum NewsItemTypeEnum
        Story
        Bulletin
        Category
        EditHistory
        BulletinEditHistory
    End Enum

    Public Enum NewsApplicationTypeEnum
        Unknown
    End Enum

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.Database

    Public Class Category
    End Class

    Public Class NewsDatabaseSettings
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.Stories

    Public Class Story
        Inherits NewsItemBase
    End Class

    Public Class StoryInfo
    End Class

    Public Class StoryMediaAttachment
    End Class

    Public Class SearchStoriesParams
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.Bulletins

    Public Class Bulletin
        Inherits NewsItemBase
    End Class

    Public Class BulletinItem
    End Class

    Public Class BulletinInfo
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News.SendTo

    Public Class SendToLocation
    End Class

    Public Class SendToParams
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.News

    ''' <summary>The bulletin part of the news service contract.</summary>
    Public Interface INewsBulletinSr
        Function ReadBulletinEditHistoryAsync(reference As Integer) As Task(Of GaldeLio.Common6.ObjectResult(Of List(Of EditHistoryItem)))
    End Interface

End Namespace
