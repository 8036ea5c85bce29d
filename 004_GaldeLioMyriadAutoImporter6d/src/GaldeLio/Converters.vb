' Collects WPF value converters that bindings use to reshape values for views. They negate
' integers, map empty strings to null, and test numbers, objects and strings for a value. They
' also map booleans to radio-button state or a double, convert between UTC and local time, build
' brushes from colours (with a set opacity or in greyscale), truncate text, read a TimeSpan's
' minutes and decode image bytes. Each class stands alone and keeps no state apart from
' BoolRadioConverter's Inverse property. Converters that cannot read their input mostly return
' DependencyProperty.UnsetValue, so the binding falls back to its FallbackValue or the target's
' default; several one-way converters throw from ConvertBack.
Imports GaldeLio.MyriadAutoImporter6d
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging


Namespace Global.GaldeLio
  ''' <summary>
  ''' Negates in both directions, so ConvertBack undoes Convert: 5 becomes -5 and goes back to 5.
  ''' CInt accepts numeric strings and rounds halves to even, so 2.5 gives -2. Nothing becomes 0,
  ''' and anything CInt rejects also gives 0.
  ''' </summary>
  Public Class NegateIntegerConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
      Try
        Return -CInt(value)
      Catch ex As Exception
        Return 0
      End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
      Try
        Return -CInt(value)
      Catch ex As Exception
        Return 0
      End Try
    End Function
  End Class

#Region "Binding converters to allow empty strings to be treated like nothing (and viceversa)"

  Public Class NullableValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Return value
    End Function

    ''' <summary>
    ''' Any value whose text is empty, including "", goes back to the source as Nothing. A
    ''' whitespace string such as " " passes through unchanged, because only emptiness is tested.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString()) Then
        Return Nothing
      Else
        Return value
      End If
    End Function
  End Class

  Public Class NumberHasValueConverter
    Implements IValueConverter

    ''' <summary>
    ''' Numeric values, including numeric strings such as "0", give False for zero and True
    ''' otherwise. Non-numeric input gives UnsetValue rather than False.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      If IsNumeric(value) Then
        If CDbl(value) = 0 Then
          Return False
        Else
          Return True
        End If
      End If
      Return DependencyProperty.UnsetValue
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Throw New NotImplementedException()
    End Function
  End Class

  ''' <summary>
  ''' Returns True when value and parameter are numerically equal: value 2 with parameter "2" gives
  ''' True. ConvertBack returns the parameter unchanged when checked, which is still a string if it
  ''' was set in XAML, and leaves the source as it is when unchecked (a radio button unchecked by
  ''' another of its group being chosen).
  ''' </summary>
  Public Class NumberEqualsValueConverter
    Implements IValueConverter

    ''' <summary>
    ''' If either side is non-numeric the result is UnsetValue, so the target takes its fallback
    ''' instead of being set to False.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      If Not IsNumeric(parameter) Then Return DependencyProperty.UnsetValue
      Dim testValue As Double = CDbl(parameter)
      If Not IsNumeric(value) Then
        Return DependencyProperty.UnsetValue
      Else
        Return CDbl(value).Equals(testValue)

      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      If Not value.Equals(True) Then Return Binding.DoNothing
      Return parameter
    End Function
  End Class
  Public Class ObjectHasValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      If value Is Nothing Then Return False
      Return True
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Throw New NotImplementedException()
    End Function
  End Class

  ''' <summary>
  ''' The exact inverse of ObjectHasValueConverter: only a null reference gives True.
  ''' </summary>
  Public Class ObjectIsNothingConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Return value Is Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Throw New NotImplementedException()
    End Function
  End Class


  Public Class StringHasValueConverter
    Implements IValueConverter

    ''' <summary>
    ''' Non-string values, even non-null objects, give False, as do empty and whitespace strings;
    ''' only a string with a visible character gives True.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim test = TryCast(value, String)
      If test IsNot Nothing Then
        If String.IsNullOrWhiteSpace(test) Then Return False
        Return True
      End If
      Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Throw New NotImplementedException()
    End Function
  End Class
  Public Class StringIsNullOrWhiteSpaceConverter
    Implements IValueConverter

    ''' <summary>
    ''' Gives the opposite of StringHasValueConverter for every input: anything that is not a
    ''' string, Nothing included, counts as null or whitespace and gives True.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

      Dim test = TryCast(value, String)
      If test IsNot Nothing Then
        Return String.IsNullOrWhiteSpace(test)
      Else
        Return True
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Throw New NotImplementedException()
    End Function
  End Class

  ''' <summary>
  ''' Unlike NullableValueConverter, this converter works in the Convert direction and also treats
  ''' whitespace as empty.
  ''' </summary>
  Public Class EmptyStringToNullConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert

      ' test to determine if the value is an empty string
      Dim test = TryCast(value, String)
      If test IsNot Nothing Then

        ' if test is an empty string, a "whitespace" string, or empty then return null, 
        ' artherwise return the string

        If String.IsNullOrWhiteSpace(test) Then Return Nothing
        Return test
      Else

        ' if the value is not a string or if it is Nothing, then do nothing and simply return original value
        Return value
      End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack

      Throw New NotImplementedException()

    End Function

  End Class

  ''' <summary>
  ''' With two instances, one of them with Inverse set, two radio buttons can share one Boolean.
  ''' With Inverse False a button shows the value and writes True when checked. With Inverse True it
  ''' shows the negation and writes False when checked.
  ''' </summary>
  Public Class BoolRadioConverter
    Implements IValueConverter

    Public Property Inverse As Boolean

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert


      ' CBool treats Nothing as False, so an unset source leaves the non-inverse button unchecked
      ' and the inverse one checked.
      Dim test As Boolean = CBool(value)
      Return If(Inverse, Not test, test)

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      ' Unchecking writes Nothing rather than a Boolean; only a checked button writes a definite
      ' value.
      If Not CBool(value) Then Return Nothing
      Return Not Inverse
    End Function
  End Class

  Public Class UtcToLocalDateTimeConverter
    Implements IValueConverter

    ''' <summary>
    ''' The value's text is parsed with current-culture rules, labelled UTC whatever kind it had,
    ''' then shifted to local time. In a zone one hour ahead of UTC, 12:00 becomes 13:00. Text that
    ''' cannot be parsed gives UnsetValue.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      If value Is Nothing Then
        Return Nothing
      End If

      Try
        Return DateTime.SpecifyKind(DateTime.Parse(value.ToString()), DateTimeKind.Utc).ToLocalTime()
      Catch ex As Exception
        Return DependencyProperty.UnsetValue
      End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      If value Is Nothing Then
        Return Nothing
      End If

      Try
        ' The reverse step: the parsed time is labelled local and shifted to UTC, so 13:00 in that
        ' zone goes back to 12:00.
        Return DateTime.SpecifyKind(DateTime.Parse(value.ToString()), DateTimeKind.Local).ToUniversalTime()
      Catch ex As Exception
        Return DependencyProperty.UnsetValue
      End Try

    End Function
  End Class

  <ValueConversion(GetType(Boolean), GetType(Double))>
  Public Class BoolToDoubleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object,
        culture As CultureInfo) As Object Implements IValueConverter.Convert
      Try
        Return If(CBool(value), System.Convert.ToDouble(parameter), 0.0)
      Catch ex As Exception
        Return DependencyProperty.UnsetValue
      End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
        culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return Nothing
    End Function
  End Class

  Public Class ColorToSolidColorBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      ' A null colour passes through as null. ConvertBack hands back the Color of a
      ' SolidColorBrush and returns any other value unchanged.
      If value Is Nothing Then Return value
      Dim color As Color = CType(value, Color)
      Return New SolidColorBrush(color)
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Dim c As SolidColorBrush = TryCast(value, SolidColorBrush)
      If c IsNot Nothing Then Return c.Color
      Return value
    End Function
  End Class

  Public Class ColorToSolidColorBrushWithAlphaConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

      If value IsNot Nothing Then

        Dim color As Color = CType(value, Color)
        Dim opacity As Double = 0

        If parameter IsNot Nothing Then
          ' The parameter is an opacity from 0 to 1 that replaces the colour's alpha. "0.5" gives
          ' 255 * 0.5 = 127.5, which CType rounds to even as 128. A missing, unparsable or
          ' out-of-range parameter keeps the colour's own alpha.
          If Double.TryParse(parameter, opacity) AndAlso opacity >= 0 AndAlso opacity <= 1 Then

            color.A = CType(255 * opacity, Byte)

          End If
        End If

        Return New SolidColorBrush(color)
      Else
        Return value
      End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Dim c As SolidColorBrush = TryCast(value, SolidColorBrush)
      If c IsNot Nothing Then Return c.Color
      Return value
    End Function
  End Class

  ''' <summary>
  ''' Truncates text to the number of characters given by the parameter: "Hello" with "3" gives
  ''' "Hel". Text no longer than that, or a parameter that is not an integer, returns the text
  ''' whole; null or whitespace input gives Nothing.
  ''' </summary>
  Friend Class PrefixValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
      Implements IValueConverter.Convert

      If String.IsNullOrWhiteSpace(value) Then
        Return Nothing
      End If

      Dim text = value.ToString()
      Dim numChars = 0
      If Integer.TryParse(parameter.ToString(), numChars) AndAlso text.Length > numChars Then
        Return text.Substring(0, numChars)
      Else
        Return text
      End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
    Implements IValueConverter.ConvertBack
      Throw New NotSupportedException()
    End Function
  End Class


  Public Class ColorToMonochromeSolidColorBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

      If TypeOf value Is Color Then
        Dim c As Color = CType(value, Color)
        ' A plain average of the channels, computed as a Double and rounded to an Integer: R 10, G
        ' 20, B 31 gives 61 / 3 = 20.33, so 20. The average is at most 255, so it fits each Byte
        ' channel, and alpha is kept.
        Dim m As Integer = (CInt(c.R) + c.G + c.B) / 3

        Dim result As New Color
        result.R = m
        result.G = m
        result.B = m
        result.A = c.A
        Return New SolidColorBrush(result)
      End If
      ' Anything that is not a Color passes through unchanged, as does every value given to
      ' ConvertBack.
      Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
      Return value
    End Function
  End Class

  Public Class TimeSpanToMinsConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
      Dim test As TimeSpan
      ' Minutes is only the minutes component of the span, so "01:30:00" gives 30. ConvertBack
      ' builds a span from a whole minute count, so 30 gives 00:30:00.
      If TimeSpan.TryParse(value.ToString, test) Then Return test.Minutes
      Return DependencyProperty.UnsetValue
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      Return TimeSpan.FromMinutes(CInt(value))
    End Function
  End Class

  Public Class ByteArrayToImageSourceConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.Convert

      Dim bytes = TryCast(value, Byte())
      ' Null input, anything that is not a byte array, and empty arrays give no image, as does
      ' data the decoder rejects.
      If bytes Is Nothing OrElse bytes.Length = 0 Then
        Return Nothing
      End If

      Try
        Using ms = New System.IO.MemoryStream(bytes)
          Dim image = New BitmapImage()
          image.BeginInit()
          ' OnLoad makes EndInit read and decode the whole stream, which matters because the
          ' MemoryStream is disposed when the Using block ends. Freeze then makes the bitmap
          ' read-only so it can be used from other threads.
          image.CacheOption = BitmapCacheOption.OnLoad
          image.StreamSource = ms
          image.EndInit()
          image.Freeze()
          Return image
        End Using
      Catch ex As Exception
        Return Nothing
      End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IValueConverter.ConvertBack

      Throw New NotImplementedException()
    End Function
  End Class
#End Region
End Namespace
