''' <summary>
''' Describes one rendition of a news item as read by Newtonsoft.Json, with Title HTML-decoded and
''' Filename URL-decoded through their converters. IsImage and IsAudio test the MIME type prefix
''' without regard to case, so "Audio/MPEG" counts as audio, and both are False when MimeType is
''' Nothing.
''' </summary>
Public Class NinJSRendition
    <Newtonsoft.Json.JsonConverter(GetType(HtmlDecodedStringConverter))>
    Public Property Title As String

    Public Property Href As String
    Public Property MimeType As String
    <Newtonsoft.Json.JsonConverter(GetType(UrlDecodedStringConverter))>
    Public Property Filename As String
    Public Property Width As Integer
    Public Property Height As Integer

    Public ReadOnly Property IsImage As Boolean
        Get
            Return Me.MimeType IsNot Nothing AndAlso Me.MimeType.StartsWith("image/", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsAudio As Boolean
        Get
            Return Me.MimeType IsNot Nothing AndAlso Me.MimeType.StartsWith("audio/", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

End Class
