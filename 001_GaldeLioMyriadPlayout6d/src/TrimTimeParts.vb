''' <summary>
''' Bit flags that pick the time parts to show, where each composite member is the sum of its single
''' parts.
''' </summary>
<Flags()>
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
    HoursMinsSecsMilliseconds = 30

    ''' <summary>
    ''' This bit combines with any part set, for example LMinsSecs = 4096 + 4 + 2 = 4102.
    ''' </summary>
    LeadingZeroes = 4096
    LHundredths = 4097
    LSecs = 4098
    LMinsSecs = 4102
    LMinsSecsHundredths = 4103
    LHoursMins = 4108
    LHoursMinsSecs = 4110
    LHoursMinsSecsHundredths = 4111
    LHoursMinsSecsMilliseconds = 4126
End Enum
