' Shows a DateTime as a full local date and time in the current culture's pattern. An unset value
' shows blank.
Imports System.Windows.Data

<ValueConversion(GetType(DateTime), GetType(String))> _
Public Class UtcToLocalFullDateTimeConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As Type, _
                            ByVal parameter As Object, _
                            ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Nothing in gives Nothing out, and the target shows nothing.
        If value Is Nothing Then Return Nothing

        Dim dispShort As Boolean = False
        If parameter IsNot Nothing Then
            If parameter.ToString.Equals("short", StringComparison.InvariantCultureIgnoreCase) Then
                dispShort = True
            End If
        End If

        Try
            Dim dt As DateTime = DirectCast(value, DateTime)
            ' DateTime.MinValue, the default of an unset DateTime, gives Nothing.
            If dt <= DateTime.MinValue Then Return Nothing
            ' ToLocalTime treats Utc and Unspecified values as UTC and leaves Local values
            ' unchanged.
            Dim local As DateTime = dt.ToLocalTime
            ' A "short" parameter selects "f" (full date with short time); anything else selects
            ' "F" (full date with long time).
            Return local.ToString(If(dispShort, "f", "F"))
        Catch ex As Exception
            ' A value that is not a DateTime fails DirectCast and lands here as an empty string.
            Return ""
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As Type, _
                                ByVal parameter As Object, _
                                ByVal culture As  _
                                Globalization.CultureInfo _
                                ) As Object Implements IValueConverter.ConvertBack
        ' DoNothing leaves the source property unchanged if the target is ever edited.
        Return Binding.DoNothing

    End Function

End Class
