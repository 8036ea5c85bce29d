' Holds one new story found by a poll, as a built story object, text or a link chosen by Type,
' with remote audio and other attachments and the references used to recognise it again.
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News

Public Class NewStoryInfo

    Public Enum NewStoryTypeEnum
        StoryObject
        StoryText
        StoryLink
    End Enum

    Public Property StoryObject As Stories.Story
    Public Property StoryText As String
    Public Property Type As NewStoryTypeEnum
    Public Property AudioFiles As New List(Of RemoteAttachment)
    Public Property Attachments As New List(Of RemoteAttachment)
    Public Property ExternalReference As String
    Public Property SourceItem As String
    Public Property UniqueReference As String
    Public Property ExceptionObject As Exception
    Public Property Title As String
End Class
