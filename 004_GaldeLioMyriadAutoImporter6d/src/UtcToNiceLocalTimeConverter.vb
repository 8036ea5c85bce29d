' Shows only the local time of a DateTime, in the current culture's short time format. The date is
' ignored.
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(DateTime), GetType(String))> _
Public Class UtcToNiceLocalTimeConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As System.Type, _
                            ByVal parameter As Object, _
                            ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Nothing gives Nothing, so the target is left empty.
        If value Is Nothing Then Return Nothing

        Try
            Dim dt As DateTime = DirectCast(value, DateTime).ToLocalTime
            ' ToShortTimeString uses the current culture, not the culture argument passed in.
            Return dt.ToShortTimeString
        Catch ex As Exception
            ' A value that is not a DateTime returns an empty string.
            Return ""
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As Type, _
                                ByVal parameter As Object, _
                                ByVal culture As  _
                                Globalization.CultureInfo _
                                ) As Object Implements IValueConverter.ConvertBack
        ' Binding.DoNothing tells the binding engine to leave the source property unchanged.
        Return Binding.DoNothing

    End Function

End Class
