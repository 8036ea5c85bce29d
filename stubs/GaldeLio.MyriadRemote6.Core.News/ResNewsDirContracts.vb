' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' members of the news contract (INewsSr) that part 005's news pieces implement, with the signatures
' they implement them with, and the types nested in the contract. Declarations and plain data.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.SendTo
Imports GaldeLio.MyriadDatabaseCore6.News.Stories

Namespace GaldeLio.MyriadRemote6.Core.News

    Partial Public Interface INewsSr
        Inherits GaldeLio.MyriadNewsDatabaseCore6.INewsSr6

        Function WriteNewsStory(story As Story) As Task(Of IntegerResult)
        Function DeleteNewsStory(reference As Integer) As Task(Of BooleanResult)
        Function ArchiveNewsStory(reference As Integer) As Task(Of BooleanResult)
        Function ReadNewsStoryImageAttachmentInfos(storyReference As Integer) As Task(Of ObjectResult(Of List(Of String)))
        Function GetNewsBulletinCategories() As Task(Of ObjectResult(Of List(Of Category)))
        Function GetNewsStoryPriorities() As Task(Of ObjectResult(Of List(Of Category)))
        Function GetNewsSendToLocations() As Task(Of ObjectResult(Of List(Of SendToLocation)))
        Function ReadNewsSendToLocationImage(sendToLocationId As Integer) As Task(Of ObjectResult(Of Byte()))
        Function ReadAllAuthorUsers() As Task(Of ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo)))
        Function ReadAllEditorUsers() As Task(Of ObjectResult(Of List(Of INewsSr.MyriadNewsUserInfo)))

        ''' <summary>A user of the news database, as the news clients list authors and editors.</summary>
        Class MyriadNewsUserInfo
            Public Property UserReference As Integer
            Public Property Name As String = ""
            Public Property LoginName As String = ""
            Public Property IsEditor As Boolean
        End Class

        ''' <summary>Another session of the same user on the news database.</summary>
        Class ActiveUserLocations
            Public Property SessionId As String = ""
            Public Property SessionStartUtc As Date
        End Class

        ''' <summary>Whether the news database opened; when refused for other sessions, which.</summary>
        Class OpenNewsDatabaseResult
            Inherits BooleanResult

            Public Property ActiveUserLocations As List(Of ActiveUserLocations)
            Public Property OpenStationId As Integer

            Public Sub New(result As Boolean, errorMessage As String)
                MyBase.New(result, errorMessage)
            End Sub

            Public Sub New(result As Boolean, ex As Exception)
                MyBase.New(result, ex)
            End Sub
        End Class
    End Interface

End Namespace
