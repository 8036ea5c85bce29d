' Turns a Boolean binding into a grid row height: True gives a 1* row that takes its share of the
' space, and False gives a zero-height row. A Nothing value goes through CBool as False.
Imports System.Windows.Data
Imports System.Windows

<System.Windows.Data.ValueConversion(GetType(Boolean), GetType(System.Windows.GridLength))>
    Public Class BoolToGridRowHeightConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

            Return If(CBool(value), New System.Windows.GridLength(1, System.Windows.GridUnitType.Star), New System.Windows.GridLength(0))
        End Function

        Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' Works one way only; Nothing is returned instead of a converted value.
            Return Nothing
        End Function

    End Class
