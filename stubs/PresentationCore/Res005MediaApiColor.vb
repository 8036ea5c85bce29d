' Stand-in for WPF's PresentationCore under Mono (see PresentationCore.vbproj): the colour that part
' 005's media Web API carries for a media item's text and background (UpdatableMediaItem). As WPF has
' it: four channels, equality, and "#AARRGGBB" as its text through its type converter (which is how
' JSON writes and reads it).
Imports System.ComponentModel
Imports System.Globalization

Namespace System.Windows.Media

    <TypeConverter(GetType(ColorConverter))>
    Public Structure Color
        Implements IEquatable(Of Color)

        Public Property A As Byte
        Public Property R As Byte
        Public Property G As Byte
        Public Property B As Byte

        Public Shared Function FromArgb(a As Byte, r As Byte, g As Byte, b As Byte) As Color
            Return New Color With {.A = a, .R = r, .G = g, .B = b}
        End Function

        Public Overloads Function Equals(other As Color) As Boolean Implements IEquatable(Of Color).Equals
            Return A = other.A AndAlso R = other.R AndAlso G = other.G AndAlso B = other.B
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Color AndAlso Equals(DirectCast(obj, Color))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (CInt(A) << 24) Or (CInt(R) << 16) Or (CInt(G) << 8) Or CInt(B)
        End Function

        Public Shared Operator =(left As Color, right As Color) As Boolean
            Return left.Equals(right)
        End Operator

        Public Shared Operator <>(left As Color, right As Color) As Boolean
            Return Not left.Equals(right)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "#{0:X2}{1:X2}{2:X2}{3:X2}", A, R, G, B)
        End Function

    End Structure

    ''' <summary>A colour from its "#AARRGGBB" or "#RRGGBB" text.</summary>
    Public Class ColorConverter
        Inherits TypeConverter

        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim text = TryCast(value, String)
            If text Is Nothing Then Return MyBase.ConvertFrom(context, culture, value)
            Dim digits = text.Trim().TrimStart("#"c)
            If digits.Length = 6 Then digits = "FF" & digits
            Dim argb = UInteger.Parse(digits, NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            Return Color.FromArgb(CByte(argb >> 24), CByte((argb >> 16) And &HFFUI), CByte((argb >> 8) And &HFFUI), CByte(argb And &HFFUI))
        End Function
    End Class

End Namespace
