' Models one news story as Json.NET reads it, passing text fields through
' HtmlDecodedStringConverter and mapping snake_case keys to properties.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports Newtonsoft.Json

Namespace LDRS
<DebuggerDisplay("Type: {Type}, Headline: {Headline}")>
Partial Public Class LDRSNewsStory

    Public Enum ContentTypeEnum
        Unknown
        Story
        Audio
        Video
        Image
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

    Public Property Id As String
    Public Property Uri As String
    ''' <summary>
    ''' Unlike LDRSAssociation.Type, this is a plain string rather than ContentTypeEnum.
    ''' </summary>
    Public Property Type As String
    ''' <summary>
    ''' Nullable, so a story without this timestamp gets Nothing rather than DateTime.MinValue.
    ''' </summary>
    Public Property FirstCreated As DateTime?
    Public Property VersionCreated As DateTime?
    ''' <summary>
    ''' Not nullable, so JSON without a pubstatus value leaves Usable, the enum's zero value.
    ''' </summary>
    Public Property PubStatus As PubStatusEnum
    Public Property Urgency As Integer?
    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property UsageTerms As String
    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property Byline As String

    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property Headline As String
    <JsonProperty(PropertyName:="description_text")>
    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property DescriptionText As String
    <JsonProperty(PropertyName:="body_text")>
    <JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property BodyText As String

    Public Property Subject As IEnumerable(Of LDRSItemInfo)

    ''' <summary>
    ''' An untyped Object, so the associations value is stored in whatever JSON shape it arrives.
    ''' </summary>
    <JsonProperty(PropertyName:="associations")> Private _associationsRaw As Object
#Region "Special"
    ''' <summary>
    ''' Read from the embargotime key; Nothing when that key is absent or null.
    ''' </summary>
    <JsonProperty(PropertyName:="embargotime")> Public Property EmbargoedUntil As DateTime?
#End Region
End Class
End Namespace
