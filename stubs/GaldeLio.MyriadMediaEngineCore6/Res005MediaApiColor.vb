' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (media engine core, not served by
' any registry): the colour a media item keeps for its text and background. Part 001 writes it as an
' ARGB integer and part 003 reads it as one, while part 005's media Web API (UpdatableMediaItem,
' MediaController .UpdateMediaItem) reads and writes it as a WPF colour: one value, held as ARGB, that converts
' both ways (to WPF's colour only on request, so that integer callers keep the integer overloads).
Imports System.Globalization

Namespace GaldeLio.MyriadMediaEngineCore6

    <Newtonsoft.Json.JsonConverter(GetType(MediaItemColor.ArgbJsonConverter))>
    Public Structure MediaItemColor

        Public ReadOnly Property Argb As Integer

        Public Sub New(argb As Integer)
            Me.Argb = argb
        End Sub

        Public Shared Widening Operator CType(argb As Integer) As MediaItemColor
            Return New MediaItemColor(argb)
        End Operator

        Public Shared Widening Operator CType(colour As MediaItemColor) As Integer
            Return colour.Argb
        End Operator

        Public Shared Widening Operator CType(colour As System.Windows.Media.Color) As MediaItemColor
            Return New MediaItemColor((CInt(colour.A) << 24) Or (CInt(colour.R) << 16) Or (CInt(colour.G) << 8) Or CInt(colour.B))
        End Operator

        Public Shared Narrowing Operator CType(colour As MediaItemColor) As System.Windows.Media.Color
            Return System.Windows.Media.Color.FromArgb(CByte((colour.Argb >> 24) And &HFF), CByte((colour.Argb >> 16) And &HFF), CByte((colour.Argb >> 8) And &HFF), CByte(colour.Argb And &HFF))
        End Operator

        Public Shared Operator =(left As MediaItemColor, right As MediaItemColor) As Boolean
            Return left.Argb = right.Argb
        End Operator

        Public Shared Operator <>(left As MediaItemColor, right As MediaItemColor) As Boolean
            Return left.Argb <> right.Argb
        End Operator

        Public Overrides Function ToString() As String
            Return Argb.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Written and read in JSON as the ARGB integer (as the item's colour was an integer).</summary>
        Public NotInheritable Class ArgbJsonConverter
            Inherits Newtonsoft.Json.JsonConverter

            Public Overrides Function CanConvert(objectType As Type) As Boolean
                Return objectType Is GetType(MediaItemColor)
            End Function

            Public Overrides Sub WriteJson(writer As Newtonsoft.Json.JsonWriter, value As Object, serializer As Newtonsoft.Json.JsonSerializer)
                writer.WriteValue(DirectCast(value, MediaItemColor).Argb)
            End Sub

            Public Overrides Function ReadJson(reader As Newtonsoft.Json.JsonReader, objectType As Type, existingValue As Object, serializer As Newtonsoft.Json.JsonSerializer) As Object
                Return New MediaItemColor(Convert.ToInt32(reader.Value, CultureInfo.InvariantCulture))
            End Function
        End Class

    End Structure

End Namespace
