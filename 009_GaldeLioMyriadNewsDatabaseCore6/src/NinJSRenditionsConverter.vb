' Builds a list of NinJSRendition from a JSON object for Newtonsoft.Json, where each property name
' is a rendition title and each value is an object of size, type and link fields. Writing back
' emits nothing. Titles are HTML-decoded and file names URL-decoded, and a null, unparsable or
' rendition-free value yields Nothing rather than an empty list.
Imports System.Net
Imports Prism
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class NinJSRenditionsConverter
    Inherits JsonConverter(Of IEnumerable(Of NinJSRendition))

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As IEnumerable(Of NinJSRendition), hasExistingValue As Boolean, serializer As JsonSerializer) As IEnumerable(Of NinJSRendition)

        If reader.TokenType = JsonToken.Null Then
            Return Nothing
        End If

        Dim jo As JObject = Nothing

        Try
            ' JObject.Load throws when the current token is not an object, such as an array or a
            ' string. Skipping that token lets the rest of the document still deserialize, with
            ' this property left as Nothing.
            jo = JObject.Load(reader)

        Catch ex As Exception
            reader.Skip()
            Return Nothing

        End Try

        'start with an initial capacity of at least 10
        Dim lazyRenditions As New Lazy(Of List(Of NinJSRendition))(Function() New List(Of NinJSRendition)(10))

        ' The list is built only on the first object-valued entry, so
        ' {"original":{"width":800},"note":"x"} gives one rendition titled "original", while {} or
        ' {"note":"x"} gives Nothing.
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

                If rendjo("filename") IsNot Nothing Then
                    ' UrlDecode turns both "my%20pic.jpg" and "my+pic.jpg" into "my pic.jpg".
                    rend.Filename = WebUtility.UrlDecode(rendjo("filename").Value(Of String))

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
