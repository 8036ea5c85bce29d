Imports System.Windows.Data
Imports System.IO
Imports System.Windows

''' <summary>
''' Converts a bound path string into its bare file name for WPF display, and never sends a value
''' back to the source.
''' </summary>
Public Class FilenameValueConverter
    Implements IValueConverter

    ''' <summary>
    ''' Strips folder and extension: "music\track.wav" gives "track". Non-string values, including
    ''' Nothing, give UnsetValue.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf (value) Is String Then
            ' Only the last dot starts the extension, so "a.b.wav" gives "a.b".
            Return Path.GetFileNameWithoutExtension(DirectCast(value, String))
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Returning UnsetValue tells the binding that no value was produced, so edits in the
        ' target leave the source path unchanged.
        Return DependencyProperty.UnsetValue
    End Function
End Class
