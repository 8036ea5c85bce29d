' Adds up bound TimeSpans. The first value must be a TimeSpan, and later values that are not
' TimeSpans are skipped.
Imports System.Windows.Data
Imports System.Windows

Friend Class TimeSpanAdditionValueConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' At least two bound values are required, even when only the first is usable.
            If values.Count < 2 Then Return DependencyProperty.UnsetValue

            If TypeOf (values(0)) IsNot TimeSpan Then Return DependencyProperty.UnsetValue

            Dim runningValue As Long = CType(values(0), TimeSpan).Ticks

            ' Example: 1:30, 0:45 and a string give 90 + 45 minutes of ticks, which is 2:15.
            For i = 1 To values.Count - 1
                If TypeOf (values(i)) Is TimeSpan Then
                    Dim span As Long = 0
                    span = CType(values(i), TimeSpan).Ticks
                    runningValue += span
                End If
            Next
            Return TimeSpan.FromTicks(runningValue)

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class
