Namespace LDRS
    ''' <summary>
    ''' Exclude Embed Enum
    ''' </summary>
    Public Enum ExcludeEmbedEnum
        ''' <summary>
        ''' YouTube
        ''' </summary>
        YouTube

        ''' <summary>
        ''' Instagram
        ''' </summary>
        Instagram

        ''' <summary>
        ''' Facebook
        ''' </summary>
        Facebook

        ''' <summary>
        ''' Giphy
        ''' </summary>
        Giphy
    End Enum
End Namespace

Namespace PaMediaUk
    ''' <summary>
    ''' Exclude Embed Enum
    ''' </summary>
    Public Enum ExcludeEmbedEnum
        ''' <summary>
        ''' YouTube
        ''' </summary>
        YouTube

        ''' <summary>
        ''' Instagram
        ''' </summary>
        Instagram

        ''' <summary>
        ''' Facebook
        ''' </summary>
        Facebook

        ''' <summary>
        ''' Giphy
        ''' </summary>
        Giphy
    End Enum
End Namespace
