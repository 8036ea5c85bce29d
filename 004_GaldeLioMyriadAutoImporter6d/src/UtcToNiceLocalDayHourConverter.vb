' Shows a DateTime as the local full weekday name plus short time, for example "Monday" followed
' by the culture's short time. The date is dropped, so two times a week apart look the same.
Imports System.Windows.Data
<ValueConversion(GetType(DateTime), GetType(String))> _
Public Class UtcToNiceLocalDayHourConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As System.Type, _
                            ByVal parameter As Object, _
                            ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert


        If value Is Nothing Then Return Nothing

        Try
            Dim dt As DateTime = DirectCast(value, DateTime).ToLocalTime
            ' Formatting uses the current culture, not the culture argument.
            Return dt.ToString("dddd") & " " & dt.ToShortTimeString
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
        Return Binding.DoNothing

    End Function

End Class
