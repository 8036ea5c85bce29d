' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the news
' contract member that part 005's media catalog piece (ConnectionSr-Media.ChangeNotificationAndStatistics) implements, with the
' signature it implements it with. Declaration only.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadRemote6.Core.News

    Partial Public Interface INewsSr
        Function AddNewsStoryImageAttachment(storyReference As Integer, filename As String, data As Byte()) As Task(Of StringResult)
    End Interface

End Namespace
