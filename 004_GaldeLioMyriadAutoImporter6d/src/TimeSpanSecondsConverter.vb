' Converts between a TimeSpan and a number of seconds, in both directions.
Imports System.Windows.Data

<ValueConversion(GetType(TimeSpan), GetType(Single))> _
Public NotInheritable Class TimeSpanSecondsConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As Type, _
                            ByVal parameter As Object, _
                            ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert


        If TypeOf (value) Is TimeSpan Then
            Dim v As TimeSpan = DirectCast(value, TimeSpan)
            ' TotalSeconds keeps fractions, so 1.5 seconds gives 1.5.
            Return v.TotalSeconds
        Else
            ' Non-TimeSpan values go through CSng, so numeric strings convert, and text that is
            ' not a number throws.
            Return CSng(value)
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As Type, _
                                ByVal parameter As Object, _
                                ByVal culture As  _
                                Globalization.CultureInfo _
                                ) As Object Implements IValueConverter.ConvertBack
        Try
            ' Example: 90 becomes 00:01:30. The value passes through Single first, so very large
            ' or very finely divided second counts lose precision.
            Return TimeSpan.FromSeconds(CSng(value))
        Catch ex As Exception
            ' The exception is passed back to the binding engine unchanged.
            Throw
        End Try
    End Function

End Class
