''' <summary>
''' Bit flags for time parts, where each composite member sums single parts and each L member adds
''' the separate LeadingZeroes bit.
''' </summary>
<Flags>
Public Enum TrimTimeParts
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8
    MinsSecs = 6
    MinsSecsHundredths = 7
    HoursMins = 12
    HoursMinsSecs = 14
    HoursMinsSecsHundredths = 15
    ''' <summary>
    ''' 30 is Milliseconds 16 plus Hours, Mins and Secs (8+4+2), so the Hundredths bit is left out.
    ''' </summary>
    HoursMinsSecsMilliseconds = 30
    LeadingZeroes = 1 << 12
    LHundredths = LeadingZeroes + Hundredths
    LSecs = LeadingZeroes + Secs
    LMinsSecs = LeadingZeroes + MinsSecs
    LMinsSecsHundredths = LeadingZeroes + MinsSecsHundredths
    LHoursMins = LeadingZeroes + HoursMins
    LHoursMinsSecs = LeadingZeroes + HoursMinsSecs
    LHoursMinsSecsHundredths = LeadingZeroes + HoursMinsSecsHundredths
    LHoursMinsSecsMilliseconds = LeadingZeroes + HoursMinsSecsMilliseconds
End Enum
