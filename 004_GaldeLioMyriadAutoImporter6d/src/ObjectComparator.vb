' Returns True when every bound value equals the first one, for example to compare a current item
' with a selected item.
Imports System.Windows.Data
Imports System.Windows

Public Class ObjectComparator
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
            ' With fewer than two values there is nothing to compare.
            If values.Count <= 1 Then Return DependencyProperty.UnsetValue

            For i = 1 To values.Count - 1
                ' Two Nothings count as equal. If only the first is Nothing,
                ' values(i).Equals(Nothing) decides. Equals on boxed value types compares by
                ' value.
                If values(0) Is Nothing AndAlso values(i) Is Nothing Then Continue For
                If values(i) Is Nothing Then Return False
                If values(i).Equals(values(0)) = False Then Return False
            Next
            Return True

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Return DependencyProperty.UnsetValue
        End Function

    End Class
