' Subtracts every later bound TimeSpan from the first. An optional TimeSpan parameter is then
' combined with the difference through ModGeneral.Max.
Imports System.Windows.Data
Imports System.Windows

Friend Class TimeSpanSubtractionValueConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' At least two values are needed; otherwise the binding falls back.
            If values.Count < 2 Then Return DependencyProperty.UnsetValue

            If TypeOf (values(0)) IsNot TimeSpan Then Return DependencyProperty.UnsetValue

            Dim runningValue As Long = CType(values(0), TimeSpan).Ticks

            For i = 1 To values.Count - 1
                If TypeOf (values(i)) Is TimeSpan Then
                    Dim span As Long = 0
                    span = CType(values(i), TimeSpan).Ticks
                    ' Values that are not TimeSpans are skipped, so they do not stop the
                    ' subtraction.
                    runningValue -= span
                End If
            Next
            ' The difference can be negative. Example: 5:00 - 2:00 - 4:00 gives -1:00 before the
            ' parameter step.
            Dim answer As TimeSpan = TimeSpan.FromTicks(runningValue)
            ' The parameter is applied only when it is a TimeSpan object; a plain XAML string is
            ' ignored.
            If TypeOf (parameter) Is TimeSpan Then
                Dim minAnswer As TimeSpan = DirectCast(parameter, TimeSpan)
                answer = ModGeneral.Max(answer, minAnswer)
            End If

            Return answer
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function

    End Class
