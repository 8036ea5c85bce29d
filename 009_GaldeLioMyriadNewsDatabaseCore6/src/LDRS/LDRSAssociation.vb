' Models one item associated with a news story as read by Json.NET, and picks the first image or
' audio rendition from its Renditions list on request.
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace LDRS
Public Class LDRSAssociation
    Public Property Id As String

    ''' <summary>
    ''' Excluded from JSON, so after deserialization it stays Unknown, the enum's zero value, until
    ''' code sets it.
    ''' </summary>
    <JsonIgnore>
    Public Property Type As LDRSNewsStory.ContentTypeEnum
    Public Property Headline As String
    <JsonProperty(PropertyName:="description_text")>
    Public Property Description As String

    <JsonConverter(GetType(NinJSRenditionsConverter))>
    Public Property Renditions As List(Of NinJSRendition)


    Public ReadOnly Property OriginalImage As NinJSRendition
        Get
            ' The title "original" matches in any letter case; the result is Nothing when no image
            ' rendition has that title.
            Return Renditions.FirstOrDefault(Function(rd) rd.IsImage AndAlso rd.Title.Equals("original", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Public Function GetFirstImage() As NinJSRendition
        Return Renditions.FirstOrDefault(Function(rd) rd.IsImage)
    End Function
    Public Function GetFirstAudio() As NinJSRendition
        Return Renditions.FirstOrDefault(Function(rd) rd.IsAudio)
    End Function

End Class
End Namespace
