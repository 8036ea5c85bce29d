Imports System.ComponentModel

Namespace Database
    ''' <summary>
    ''' Category Types Enum
    ''' </summary>
    Public Enum CategoryTypeEnum
        ''' <summary>
        ''' Story:
        ''' </summary>
        <Description("[StoryCategories]")>
        Story

        ''' <summary>
        ''' Bulletin:
        ''' </summary>
        <Description("[BulletinCategories]")>
        Bulletin

        ''' <summary>
        ''' Destination:
        ''' </summary>
        <Description("[Destinations]")>
        Destination

        Programme
        WorkExperience
        AudioAction
        MediaLibraries
        MediaFiles
    End Enum
End Namespace
