Imports System.Windows.Data
Imports System.Windows

<ValueConversion(GetType(Object), GetType(Double))>
    Public Class DoubleScaleValueConverter
        Implements IValueConverter

        ''' <summary>
        ''' Returns the value unchanged when there is no parameter, and UnsetValue when the value is
        ''' not numeric. A parameter that is neither numeric nor a string fails the DirectCast
        ''' below.
        ''' </summary>
        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' value is expected to be a Double or something we can convert to Double
            ' Parameter is expected to be a Double or something we can convert to Double by which to scale the value.
            ' parameter is alternatively a string of two double values ("scale,min"): the value is multiplied by scale and kept at or above min
            If parameter Is Nothing Then Return value

            If IsNumeric(value) = False Then Return DependencyProperty.UnsetValue

            Dim d As Double = CDbl(value)
            If IsNumeric(parameter) AndAlso Not TypeOf parameter Is String Then
                Dim p As Double = CDbl(parameter)
                Return d * p
            End If
            Dim ps As String = DirectCast(parameter, String)
            If ps.IndexOf(",", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                Dim parts() As String = ps.Split(","c)
                Dim p1 As Double = Double.Parse(parts(0), Globalization.CultureInfo.InvariantCulture)
                ' Example: value 10 with "0.5,8" gives Max(8, 5) = 8. Both parts are parsed with
                ' the invariant culture, so they need a dot as the decimal separator.
                Return Math.Max(Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture), d * p1)
            Else
                Dim p As Double = Double.Parse(ps, Globalization.CultureInfo.InvariantCulture)
                Return d * p
            End If

        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class
