' Provides three read-side Newtonsoft.Json converters that the model properties attach by
' attribute. Two of them unescape string tokens (URL or HTML escaping), and one builds the
' rendition list for images. Each returns Nothing for a JSON null, and only the HTML converter
' writes anything back, writing the decoded text unchanged.
Imports System.Net
Imports Prism
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace PaMediaUk

Public Class UrlDecodedStringConverter
    Inherits JsonConverter(Of String)

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As String, hasExistingValue As Boolean, serializer As JsonSerializer) As String

        If reader.TokenType = JsonToken.Null Then
            Return Nothing
        End If

        ' reader.Value holds a String only for string tokens, so numbers or booleans come out as
        ' Nothing instead of being converted to text.
        Dim value = TryCast(reader.Value, String)

        If value Is Nothing Then
            Return Nothing
        End If

        ' For example, "%2Fnews%3Fpage%3D2" becomes "/news?page=2", and a literal "+" becomes a
        ' space.
        Return WebUtility.UrlDecode(value)

    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As String, serializer As JsonSerializer)
        Return

    End Sub

End Class

Public Class HtmlDecodedStringConverter
    Inherits JsonConverter(Of String)

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As String, hasExistingValue As Boolean, serializer As JsonSerializer) As String

        If reader.TokenType = JsonToken.Null Then
            Return Nothing
        End If

        Dim value = TryCast(reader.Value, String)

        If value Is Nothing Then
            Return Nothing
        End If

        ' "Tom &amp; Jerry" becomes "Tom & Jerry".
        Return WebUtility.HtmlDecode(value)

    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As String, serializer As JsonSerializer)
        ' The stored text is written as it is, so a round trip does not restore the original
        ' entity escapes.
        writer.WriteValue(value)
        Return

    End Sub

End Class

''' <summary>
''' Matches NinJSRenditionsConverter in its null, failed-load and empty cases, except that it does
''' not read a "filename" field, so Filename stays unset.
''' </summary>
Public Class RenditionsConverter
    Inherits JsonConverter(Of IEnumerable(Of NinJSRendition))

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As IEnumerable(Of NinJSRendition), hasExistingValue As Boolean, serializer As JsonSerializer) As IEnumerable(Of NinJSRendition)

        If reader.TokenType = JsonToken.Null Then
            Return Nothing
        End If

        Dim jo As JObject = Nothing

        Try
            ' If the value cannot be loaded as an object, the token is skipped and Nothing is
            ' returned, so a malformed renditions value does not abort the enclosing story.
            jo = JObject.Load(reader)

        Catch ex As Exception
            reader.Skip()
            Return Nothing

        End Try

        'start with an initial capacity of at least 10
        Dim lazyRenditions As New Lazy(Of List(Of NinJSRendition))(Function() New List(Of NinJSRendition)(10))

        ' Entries whose value is not an object are dropped, and if none qualify the lazy list is
        ' never created and Nothing is returned.
        For Each prop In jo.Properties

            Dim rend As New NinJSRendition With
            {
                .Title = WebUtility.HtmlDecode(prop.Name)
            }

            Dim rendjo = TryCast(prop.Value, JObject)

            If rendjo IsNot Nothing Then

                If rendjo("width") IsNot Nothing Then
                    rend.Width = rendjo("width").Value(Of Integer)

                End If

                If rendjo("height") IsNot Nothing Then
                    rend.Height = rendjo("height").Value(Of Integer)

                End If

                If rendjo("mimetype") IsNot Nothing Then
                    rend.MimeType = rendjo("mimetype").Value(Of String)

                End If

                If rendjo("href") IsNot Nothing Then
                    rend.Href = rendjo("href").Value(Of String)

                End If

                lazyRenditions.Value.Add(rend)

            End If

        Next

        If lazyRenditions.IsValueCreated Then
            Return lazyRenditions.Value

        Else
            Return Nothing

        End If

    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As IEnumerable(Of NinJSRendition), serializer As JsonSerializer)
        Return

    End Sub

End Class

End Namespace
