' Shows a local date and time. The parameter may contain "short", which selects a short time, and
' "datefirst", which puts the date before the time, in any case and together, e.g.
' "short,datefirst". The date uses the culture's long date pattern with months abbreviated, and
' gets a weekday abbreviation when the pattern lacks one.
Imports System.Windows.Threading
Imports System.Windows.Data

<ValueConversion(GetType(DateTime), GetType(String))> _
Public Class UtcToNiceLocalDateTimeConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As Type, _
                            ByVal parameter As Object, _
                            ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If value Is Nothing Then Return Nothing

        Dim optShortTime As Boolean = False
        Dim optDatesFirst As Boolean = False
        If parameter IsNot Nothing Then
            ' IndexOf matches the word anywhere in the parameter, so both options can share one
            ' string.
            If parameter.ToString.IndexOf("short", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                optShortTime = True
            End If
            If parameter.ToString.IndexOf("datefirst", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                optDatesFirst = True
            End If
        End If

        Try
            Dim d As DateTime = DirectCast(value, DateTime).ToLocalTime

            Dim Shortd As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern
            Shortd = Shortd.Replace("MMMM", "MMM")  ' Shorten month names

            ' formatT is already formatted time text, not a format string; it is joined to the
            ' date text.
            Dim formatT As String = If(optShortTime, d.ToShortTimeString, d.ToLongTimeString)

            ' "dddd" contains "ddd", so a pattern with the full weekday skips the added
            ' abbreviation.
            If Shortd.Contains("ddd") Then
                ' Long date pattern includes the day of week... just show the pattern without using ToLongDateString()
                If optDatesFirst Then
                    Return d.ToString(Shortd) & ", " & formatT
                Else
                    Return formatT & ", " & d.ToString(Shortd)
                End If
            Else
                ' Add the day of week prefix.
                If optDatesFirst Then
                    ' With date first, the weekday abbreviation goes in front of the time, giving
                    ' "date, ddd time".
                    Return d.ToString(Shortd) & ", " & d.ToString("ddd") & " " & formatT
                Else
                    ' By default the result is "time, ddd date".
                    Return formatT & ", " & d.ToString("ddd") & " " & d.ToString(Shortd)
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
