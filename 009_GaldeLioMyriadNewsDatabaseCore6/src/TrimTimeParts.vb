''' <summary>
''' Trim Time Parts
''' </summary>
<Flags>
Public Enum TrimTimeParts
    ''' <summary>
    ''' Milliseconds
    ''' </summary>
    Milliseconds = 16

    ''' <summary>
    ''' Hundredths
    ''' </summary>
    Hundredths = 1

    ''' <summary>
    ''' Seconds
    ''' </summary>
    Secs = 2

    ''' <summary>
    ''' Minutes
    ''' </summary>
    Mins = 4

    ''' <summary>
    ''' Hours
    ''' </summary>
    Hours = 8


    ''' <summary>
    ''' Minutes and Seconds
    ''' </summary>
    MinsSecs = Mins + Secs

    ''' <summary>
    ''' Minutes Seconds and Hundredths
    ''' </summary>
    MinsSecsHundredths = Mins + Secs + Hundredths

    ''' <summary>
    ''' Hours and Minutes
    ''' </summary>
    HoursMins = Hours + Mins

    ''' <summary>
    ''' Hours, Minutes and Seconds
    ''' </summary>
    HoursMinsSecs = Hours + Mins + Secs

    ''' <summary>
    ''' Hours, Minutes, Seconds and Hundredths
    ''' </summary>
    HoursMinsSecsHundredths = Hours + Mins + Secs + Hundredths

    ''' <summary>
    ''' Hours, Minutes, Seconds and Milliseconds
    ''' </summary>
    HoursMinsSecsMilliseconds = Hours + Mins + Secs + Milliseconds

    ''' <summary>
    ''' Leading Zeroes
    ''' </summary>
    LeadingZeroes = 4096

    ''' <summary>
    ''' Leading Hundredths
    ''' </summary>
    LHundredths = LeadingZeroes + Hundredths

    ''' <summary>
    ''' Leading Seconds
    ''' </summary>
    LSecs = LeadingZeroes + Secs

    ''' <summary>
    ''' Leading Minutes and Seconds
    ''' </summary>
    LMinsSecs = LeadingZeroes + Mins + Secs

    ''' <summary>
    ''' Leading Minutes, Seconds and Hundredths
    ''' </summary>
    LMinsSecsHundredths = LeadingZeroes + Mins + Secs + Hundredths

    ''' <summary>
    ''' Leading Hours and Minutes
    ''' </summary>
    LHoursMins = LeadingZeroes + Hours + Mins

    ''' <summary>
    ''' Leading Hours, Minutes and Seconds
    ''' </summary>
    LHoursMinsSecs = LeadingZeroes + Hours + Mins + Secs

    ''' <summary>
    ''' Leading Hours, Minutes, Seconds and Hundredths
    ''' </summary>
    LHoursMinsSecsHundredths = LeadingZeroes + Hours + Mins + Secs + Hundredths

    ''' <summary>
    ''' Leading Hours, Minutes, Seconds and Milliseconds
    ''' </summary>
    LHoursMinsSecsMilliseconds = LeadingZeroes + Hours + Mins + Secs + Milliseconds
End Enum
