''' <summary>
''' Flag values naming hours, minutes, seconds, hundredths and milliseconds parts that combine with
''' Or; each single part has its own bit, and the named combinations are sums of them.
''' </summary>
<Flags()>
Public Enum TrimTimeParts
    ''' <summary>
    ''' Milliseconds uses bit 16 even though it is listed first, so it never overlaps Hundredths
    ''' through Hours.
    ''' </summary>
    [Milliseconds] = 16
    [Hundredths] = 1
    [Secs] = 2
    [Mins] = 4
    [Hours] = 8
    [MinsSecs] = Mins + Secs
    [MinsSecsHundredths] = Mins + Secs + Hundredths
    [HoursMins] = Hours + Mins
    [HoursMinsSecs] = Hours + Mins + Secs
    [HoursMinsSecsHundredths] = Hours + Mins + Secs + Hundredths
    ''' <summary>
    ''' This sums to 8 + 4 + 2 + 16 = 30.
    ''' </summary>
    [HoursMinsSecsMilliseconds] = Hours + Mins + Secs + Milliseconds
    ''' <summary>
    ''' &amp;H1000 lies far above every part bit, so adding it leaves those bits unchanged; for
    ''' example, LHoursMinsSecsHundredths = &amp;H1000 + 15 = &amp;H100F.
    ''' </summary>
    [LeadingZeroes] = &H1000
    ' Leading zeroes versions of above
    [LHundredths] = LeadingZeroes + Hundredths
    [LSecs] = LeadingZeroes + Secs
    [LMinsSecs] = LeadingZeroes + MinsSecs
    [LMinsSecsHundredths] = LeadingZeroes + MinsSecsHundredths
    [LHoursMins] = LeadingZeroes + HoursMins
    [LHoursMinsSecs] = LeadingZeroes + HoursMinsSecs
    [LHoursMinsSecsHundredths] = LeadingZeroes + HoursMinsSecsHundredths
    [LHoursMinsSecsMilliseconds] = LeadingZeroes + HoursMinsSecsMilliseconds
End Enum
