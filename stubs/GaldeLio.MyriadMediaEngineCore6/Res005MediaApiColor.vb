' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (media engine core, not served by
' any registry): the colour a media item keeps for its text and background. Part 001 writes it as an
' ARGB integer and part 003 reads it as one, while part 005's media Web API (UpdatableMediaItem,
' MediaController .8) reads and writes it as a WPF colour: one value, held as ARGB, that converts
' both ways (to WPF's colour only on request, so that integer callers keep the integer overloads).
Imports System.ComponentModel
Imports System.Globalization

Namespace GaldeLio.MyriadMediaEngineCore6

    <TypeConverter(GetType(MediaItemColor.IntegerTextConverter))>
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

        ''' <summary>Written and read as the decimal text of the ARGB integer.</summary>
        Public NotInheritable Class IntegerTextConverter
            Inherits TypeConverter

            Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
                Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
            End Function

            Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
                If TypeOf value Is String Then Return New MediaItemColor(Integer.Parse(DirectCast(value, String), CultureInfo.InvariantCulture))
                Return MyBase.ConvertFrom(context, culture, value)
            End Function
        End Class

    End Structure

End Namespace
