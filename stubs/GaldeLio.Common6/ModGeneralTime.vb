' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the time-span
' helpers of its ModGeneral module that part 004's value converters call (formatting by the
' TrimTimeParts flags, rounding up to whole seconds, the larger of two spans). They do their plain
' work for real.
Imports System.Text

Namespace GaldeLio.Common6

    Partial Public Module ModGeneral

        ' The bits of the TrimTimeParts flags (the parts define the enum; its values are these).
        Private Const PartHundredths As Integer = 1
        Private Const PartSecs As Integer = 2
        Private Const PartMins As Integer = 4
        Private Const PartHours As Integer = 8
        Private Const PartMilliseconds As Integer = 16
        Private Const PartLeadingZeroes As Integer = 4096

        ''' <summary>
        ''' The span as text with the parts the TrimTimeParts style names, e.g. MinsSecs gives "1:05"
        ''' and LMinsSecs (leading zeroes) "01:05". The first part shown holds everything above it
        ''' (65 minutes with MinsSecs gives "65:00"); a negative span starts with "-".
        ''' </summary>
        Public Function TrimmedTime(value As TimeSpan, style As Integer) As String
            Dim negative = value < TimeSpan.Zero
            If negative Then value = value.Negate()
            Dim result As New StringBuilder()
            Dim first = True
            Dim addPart = Sub(number As Long)
                              If first Then
                                  result.Append(If((style And PartLeadingZeroes) <> 0, number.ToString("00"), number.ToString()))
                                  first = False
                              Else
                                  result.Append(":"c).Append(number.ToString("00"))
                              End If
                          End Sub
            If (style And PartHours) <> 0 Then addPart(CLng(Math.Floor(value.TotalHours)))
            If (style And PartMins) <> 0 Then addPart(If(first, CLng(Math.Floor(value.TotalMinutes)), value.Minutes))
            If (style And PartSecs) <> 0 Then addPart(If(first, CLng(Math.Floor(value.TotalSeconds)), value.Seconds))
            If (style And PartMilliseconds) <> 0 Then
                If first Then result.Append("0")
                result.Append("."c).Append(value.Milliseconds.ToString("000"))
            ElseIf (style And PartHundredths) <> 0 Then
                If first Then result.Append("0")
                result.Append("."c).Append((value.Milliseconds \ 10).ToString("00"))
            End If
            Return If(negative, "-", "") & result.ToString()
        End Function

        ''' <summary>The span rounded up to a whole number of seconds (1.2 s gives 2 s; 3 s stays 3 s).</summary>
        Public Function RoundUpToSecond(value As TimeSpan) As TimeSpan
            Dim remainder = value.Ticks Mod TimeSpan.TicksPerSecond
            If remainder = 0 Then Return value
            If remainder > 0 Then Return TimeSpan.FromTicks(value.Ticks - remainder + TimeSpan.TicksPerSecond)
            Return TimeSpan.FromTicks(value.Ticks - remainder)
        End Function

        ''' <summary>The larger of the two spans.</summary>
        Public Function Max(first As TimeSpan, second As TimeSpan) As TimeSpan
            Return If(first >= second, first, second)
        End Function

    End Module

End Namespace
