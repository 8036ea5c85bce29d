''' <summary>
''' Bit flags naming time components (hours, minutes, seconds, hundredths, milliseconds) plus a
''' leading-zeroes option; each combined member is a bitwise Or of the single-part values.
''' </summary>
<Flags>
Public Enum TrimTimeParts As Integer
    ''' <summary>
    ''' Milliseconds takes bit 16, distinct from Hundredths at 1, so the two can be told apart in a
    ''' combined value.
    ''' </summary>
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8
    MinsSecs = 4 Or 2
    MinsSecsHundredths = 4 Or 2 Or 1
    HoursMins = 8 Or 4
    HoursMinsSecs = 8 Or 4 Or 2
    HoursMinsSecsHundredths = 8 Or 4 Or 2 Or 1
    HoursMinsSecsMilliseconds = 8 Or 4 Or 2 Or 16
    ''' <summary>
    ''' 4096 shares no bit with the part values 1 to 16, so adding it leaves the parts intact; for
    ''' example LHoursMins is 4096 Or 8 Or 4, which is 4108.
    ''' </summary>
    LeadingZeroes = 4096
    LHundredths = 4096 Or Hundredths
    LSecs = 4096 Or Secs
    LMinsSecs = 4096 Or MinsSecs
    LMinsSecsHundredths = 4096 Or MinsSecsHundredths
    LHoursMins = 4096 Or HoursMins
    LHoursMinsSecs = 4096 Or HoursMinsSecs
    LHoursMinsSecsHundredths = 4096 Or HoursMinsSecsHundredths
    LHoursMinsSecsMilliseconds = 4096 Or HoursMinsSecsMilliseconds
End Enum
