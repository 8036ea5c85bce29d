' Turns a Color into a LinearGradientBrush for the style chosen by a GradientType parameter. Built
' brushes are kept in three shared dictionaries, one per style and keyed by color, so every
' binding to the same color and style gets the same brush instance.
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows

Public Class ColorToGradientBrushValueConverter
    Implements IValueConverter

    Public Enum GradientType
        SimpleSweep = 1
        CenterHighlight = 2
        CenterBump = 3
    End Enum

    ''' <summary>
    ''' The dictionaries are shared by all converter instances and are only ever added to.
    ''' </summary>
    Private Shared ReadOnly SimpleBrushCache As New Dictionary(Of Color, Brush)
    Private Shared ReadOnly CenterBrushCache As New Dictionary(Of Color, Brush)
    Private Shared ReadOnly CenterBumpBrushCache As New Dictionary(Of Color, Brush)
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value Is Nothing Then Return Nothing

        Dim g As GradientType = GradientType.SimpleSweep
        ' A parameter that is not a GradientType object, such as a plain XAML string, leaves the
        ' SimpleSweep default.
        If TypeOf (parameter) Is GradientType Then
            g = DirectCast(parameter, GradientType)
        End If
        If TypeOf (value) Is Color Then
            Dim c As Color = DirectCast(value, Color)
            Dim cache As Dictionary(Of Color, Brush)
            Select Case g
                Case GradientType.SimpleSweep : cache = SimpleBrushCache
                Case GradientType.CenterHighlight : cache = CenterBrushCache
                ' Any GradientType value other than the first two, including an undefined number,
                ' uses the CenterBump cache and layout.
                Case Else : cache = CenterBumpBrushCache
            End Select
            Dim lgb As LinearGradientBrush = Nothing
            If cache.TryGetValue(c, lgb) = False Then
                lgb = New LinearGradientBrush
                With lgb
                    ' Color.Multiply scales alpha together with the colour channels, so alpha is
                    ' set back to 255 to keep the darker shade opaque.
                    Dim endColor As Color = Color.Multiply(c, 0.75F)
                    endColor.A = 255

                    Select Case g
                        Case GradientType.SimpleSweep
                            .StartPoint = New Point(0, 0) : .EndPoint = New Point(1, 1)
                            .GradientStops.Add(New GradientStop(c, 0))
                            .GradientStops.Add(New GradientStop(endColor, 1))

                        Case GradientType.CenterHighlight
                            .StartPoint = New Point(0.5, 0) : .EndPoint = New Point(0.5, 1)
                            .GradientStops.Add(New GradientStop(endColor, 0))
                            ' The input color sits at the middle, and the 75% shade sits at the
                            ' top and bottom edges.
                            .GradientStops.Add(New GradientStop(c, 0.5))
                            .GradientStops.Add(New GradientStop(endColor, 1))

                        Case Else
                            .StartPoint = New Point(0.5, 0) : .EndPoint = New Point(0.5, 1)
                            Dim startColor As Color = Color.Multiply(c, 0.5F)
                            startColor.A = 255
                            .GradientStops.Add(New GradientStop(startColor, 0))
                            ' Stops at 0, 0.1, 0.5, 0.9 and 1 run half shade, 75% shade, full
                            ' color, 75% shade, half shade, so the band is darkest at the very
                            ' edges.
                            .GradientStops.Add(New GradientStop(endColor, 0.1))
                            .GradientStops.Add(New GradientStop(c, 0.5))
                            .GradientStops.Add(New GradientStop(endColor, 0.9))
                            .GradientStops.Add(New GradientStop(startColor, 1))

                    End Select
                End With
                cache.Add(c, lgb)

            End If
            Return lgb
        Else
            ' Non-Color values throw instead of falling back.
            Throw New System.InvalidOperationException("Unsupported type [" + value.GetType.Name + "]")
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
