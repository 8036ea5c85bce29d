Imports System.Windows.Data

''' <summary>
''' Formats a TimeSpan through ModGeneral.TrimmedTime. Other non-null values are shown through
''' ToString.
''' </summary>
<ValueConversion(GetType(TimeSpan), GetType(String))> _
Public NotInheritable Class TimeSpanConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As Type, _
                            ByVal parameter As Object, _
                            ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert


        If value Is Nothing Then Return Nothing
        If TypeOf (value) Is TimeSpan Then
            ' The style must be passed as a TrimTimeParts value. Any other parameter type,
            ' including a string, uses LMinsSecs.
            Dim style As TrimTimeParts = CInt(If(TypeOf (parameter) Is TrimTimeParts, parameter, TrimTimeParts.LMinsSecs))
            Return ModGeneral.TrimmedTime(DirectCast(value, TimeSpan), style)
        Else
            Return value.ToString()
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As Type, _
                                ByVal parameter As Object, _
                                ByVal culture As  _
                                Globalization.CultureInfo _
                                ) As Object Implements IValueConverter.ConvertBack
        Try
            ' TimeSpan.Parse reads the string with the current culture. A null or unparsable
            ' string throws.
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
