Imports System.Windows.Data

<ValueConversion(GetType(TimeSpan), GetType(String))> _
Public NotInheritable Class TimeSpanRoundUpConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As Type, _
                            ByVal parameter As Object, _
                            ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert


        ' The type check comes before the null check, so a null value falls through to the last
        ' branch and gives Nothing.
        If TypeOf (value) Is TimeSpan Then
            ' Same style rule as TimeSpanConverter: only a TrimTimeParts parameter is honoured,
            ' and anything else uses LMinsSecs.
            Dim style As TrimTimeParts = CInt(If(TypeOf (parameter) Is TrimTimeParts, parameter, TrimTimeParts.LMinsSecs))
            ' Rounding happens before trimming, so the trimmed text reflects the rounded span.
            Dim rounded As TimeSpan = ModGeneral.RoundUpToSecond(DirectCast(value, TimeSpan))
            Return ModGeneral.TrimmedTime(rounded, style)
        ElseIf value IsNot Nothing Then
            Return value.ToString()
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As Type, _
                                ByVal parameter As Object, _
                                ByVal culture As  _
                                Globalization.CultureInfo _
                                ) As Object Implements IValueConverter.ConvertBack
        Try
            ' The parsed value is returned as entered. It is not rounded again.
            Return TimeSpan.Parse(DirectCast(value, String))
        Catch ex As Exception
            ' There are several reasons TimeSpan.Parse() might throw
            ' (invalid format, argument null, etc.), but often the
            ' reason is because the value isn't ready to convert yet
            ' (say, only part of the string has been entered by the
            ' user, pending additional input). This means we should 
            ' just throw the issue back to the framework (not 
            ' return DependencyProperty.UnsetValue).
            Throw
        End Try
    End Function

End Class
