' Shows a DateTime as a local date without time. "short" gives the culture's month-day pattern.
' Otherwise it gives the culture's long date pattern with month names abbreviated, plus a weekday
' abbreviation if the pattern lacks a weekday.
Imports System.Windows.Threading
Imports System.Windows.Data

<ValueConversion(GetType(DateTime), GetType(String))> _
Public Class UtcToNiceLocalDateConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As System.Type, _
                            ByVal parameter As Object, _
                            ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If value Is Nothing Then Return Nothing

        Dim dispShort As Boolean = False
        If parameter IsNot Nothing Then
            ' Only an exact "short", in any letter case, selects the month-day form.
            If parameter.ToString.Equals("short", StringComparison.InvariantCultureIgnoreCase) Then
                dispShort = True
            End If
        End If

        Try
            Dim dt As DateTime = DirectCast(value, DateTime)
            Dim local As DateTime = dt.ToLocalTime
            If dispShort Then
                ' The short form keeps whatever month-name length the culture's month-day pattern
                ' uses.
                Dim formatD As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.MonthDayPattern
                Return local.ToString(formatD)
            Else
                Dim formatD As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern
                ' "MMMM" becomes "MMM", for example "d MMMM yyyy" becomes "d MMM yyyy". Patterns
                ' with no full month name stay as they are.
                formatD = formatD.Replace("MMMM", "MMM")    ' Shorten month names

                ' "dddd" also contains "ddd", so a pattern with the full weekday name is used as
                ' is, and the weekday is not shown twice.
                If formatD.Contains("ddd") Then
                    ' Long date pattern includes the day of week... just show the pattern without using ToLongDateString()
                    Return local.ToString(formatD)
                Else
                    ' Prepend the day of week abbreviation
                    Return local.ToString("ddd") & " " & local.ToString(formatD)
                End If
            End If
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
