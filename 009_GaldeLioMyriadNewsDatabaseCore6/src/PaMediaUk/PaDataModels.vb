' Describes a paged news feed response for Newtonsoft.Json: a packet carries paging counts and its
' stories, and each story carries metadata, subjects, links and associated images with renditions.
' String fields marked with the decoding converters are unescaped as they are read, and properties
' marked JsonIgnore are never filled from JSON. PAQueryParams separately holds request options,
' with its collections created up front.
Imports Prism
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace PaMediaUk

<DebuggerDisplay("Type: {Type}, Headline: {Headline}")>
Public Class PANewsStory

    Public Enum ContentTypeEnum
        Text
        Audio
        Video
        Picture
        Graphic
        Composite
        Component
    End Enum

    Public Enum PubStatusEnum
        Usable
        Withheld
        Canceled
        Privileged
    End Enum

    Public Property Uri As String

    Public Property Type As ContentTypeEnum

    Public Property Profile As String

    Public Property Version As String

    ''' <summary>
    ''' Nullable, so a missing or null value stays Nothing instead of becoming a default date or
    ''' zero.
    ''' </summary>
    Public Property VersionCreated As DateTime?

    Public Property PubStatus As PubStatusEnum

    Public Property Urgency As Integer?

    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property UsageTerms As String

    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property Byline As String

    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property Headline As String

    <JsonProperty("description_note")>
    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property DescriptionNote As String

    <JsonProperty("description_text")>
    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property DescriptionText As String

    <JsonProperty("body_text")>
    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property BodyText As String

    Public Property Subject As IEnumerable(Of PAItemInfo)

    Public Property Associations As PAAssociation

    Public Property Links As IEnumerable(Of PALink)

    ''' <summary>
    ''' Read from the JSON key "embargoed" and left as Nothing when that key is absent or null.
    ''' </summary>
    <JsonProperty("embargoed")>
    Public Property EmbargoedUntil As DateTime?

    Public Property Issued As DateTime?

End Class

Public Class PANewsPacket

    Public Property Total As Integer

    Public Property Limit As Integer

    Public Property Offset As Integer

    <JsonProperty("item")>
    Public Property Items As List(Of PANewsStory)

    ''' <summary>
    ''' The serializer ignores this property, so it stays Nothing after deserialization unless code
    ''' assigns it.
    ''' </summary>
    <JsonIgnore>
    Public Property Links As IEnumerable(Of PALink)

End Class

Public Class PAItemInfo

    Public Property Code As String

    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property Name As String

    Public Property Profile As String

    <JsonIgnore>
    Public Property Scheme As String

    Public Property Rel As String

End Class

Public Class PAAssociation

    Public Property FeatureImage As PAFeatureImage
    ''' <summary>
    ''' These names match JSON keys such as "associated0". Newtonsoft also falls back to
    ''' case-insensitive matching, so FeatureImage matches "featureimage".
    ''' </summary>
    Public Property associated0 As PAFeatureImage
    Public Property associated1 As PAFeatureImage
    Public Property associated2 As PAFeatureImage

    ''' <summary>
    ''' Returns the first set image in the fixed order FeatureImage, associated0, associated1,
    ''' associated2. For example, with only associated1 and associated2 set it returns associated1,
    ''' and with none set it returns Nothing.
    ''' </summary>
    Public Function GetFirstImage() As PAFeatureImage

        If FeatureImage IsNot Nothing Then
            Return FeatureImage

        ElseIf associated0 IsNot Nothing Then
            Return associated0

        ElseIf associated1 IsNot Nothing Then
            Return associated1

        ElseIf associated2 IsNot Nothing Then
            Return associated2

        Else
            Return Nothing

        End If

    End Function

End Class

Public Class PAFeatureImage

    ''' <summary>
    ''' Never read from JSON, so it keeps the enum's first value, Text, unless code sets it.
    ''' </summary>
    <JsonIgnore>
    Public Property Type As PANewsStory.ContentTypeEnum

    Public Property Headline As String

    <JsonProperty("description_text")>
    Public Property Description As String

    <JsonProperty("copyrightholder")>
    Public Property CopyrightHolder As String

    <JsonProperty("copyrightnotice")>
    Public Property CopyrightNotice As String

    <JsonProperty("description_credit")>
    Public Property DescriptionCredit As String

    ''' <summary>
    ''' Filled by RenditionsConverter, so it is Nothing rather than empty when the JSON has no
    ''' object-valued rendition entries.
    ''' </summary>
    <JsonConverter(GetType(RenditionsConverter))>
    Public Property Renditions As List(Of NinJSRendition)

    Public ReadOnly Property OriginalImage As NinJSRendition
        Get
            If Renditions Is Nothing Then Return Nothing
            ' Picks the first rendition for which IsImage is true and whose title equals
            ' "original" in any letter case, such as "Original".
            Return Renditions.FirstOrDefault(Function(rd) rd.IsImage AndAlso rd.Title.Equals("original", StringComparison.OrdinalIgnoreCase))

        End Get
    End Property

End Class

Public Class PALink

    Public Property Rel As String

    <JsonConverter(GetType(UrlDecodedStringConverter))>
    Public Property Href As String

End Class

Public Class PAQueryParams

    Public Property Offset As Integer?
    ''' <summary>
    ''' Created with New so callers can add entries without a null check, while Offset is nullable
    ''' to tell an absent value from zero.
    ''' </summary>
    Public Property QueryParams As New Dictionary(Of String, List(Of String))
    Public Property PubStatus As New List(Of PANewsStory.PubStatusEnum)
    Public Property FilterFields As New List(Of String)
    Public Property Sort As New List(Of String)

End Class

End Namespace
