Imports System.Windows.Data
Imports System.Windows

Public Class DoubleScaleValueMultiConverter
        Implements IMultiValueConverter

        ''' <summary>
        ''' Values after the first that are not numeric are skipped, which makes them act as a
        ''' factor of 1: {4, "x", 2.5} gives 10. A non-numeric first value, such as UnsetValue while
        ''' bindings load, yields UnsetValue.
        ''' </summary>
        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            ' Values are expected to be Doubles or something we can convert to Double
            ' The first value is multiplied by each of the following values that is numeric.
            If values.Count < 1 Then Return DependencyProperty.UnsetValue

            If IsNumeric(values(0)) = False Then Return DependencyProperty.UnsetValue

            Dim runningValue As Double = CDbl(values(0))

            For i = 1 To values.Count - 1
                If IsNumeric(values(i)) Then
                    Dim val As Double = 0
                    val = CDbl(values(i))

                    runningValue *= val
                End If
            Next
            Return runningValue

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class
