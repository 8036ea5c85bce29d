' URL-decodes JSON string values as they are read, so percent-encoded text reaches the model
' decoded. Null tokens and non-string values become Nothing.
Imports System.Net
Imports Newtonsoft.Json

Public Class UrlDecodedStringConverter
    Inherits JsonConverter(Of String)

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As String, hasExistingValue As Boolean, serializer As JsonSerializer) As String
        If reader.TokenType = JsonToken.Null Then
            Return Nothing
        End If

        ' TryCast gives Nothing for numeric or boolean tokens, so those deserialize as Nothing
        ' rather than as their text.
        Dim stringValue As String = TryCast(reader.Value, String)
        If stringValue Is Nothing Then
            Return Nothing
        End If

        Return WebUtility.UrlDecode(stringValue)
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As String, serializer As JsonSerializer)
    End Sub
End Class
