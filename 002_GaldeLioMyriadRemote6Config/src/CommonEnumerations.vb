''' <summary>
''' Wrapper class allowing an enum value and caption value to be placed in a ComboBox
''' </summary>
Public Class EnumComboItem : Implements IComparable(Of EnumComboItem)
    Public ReadOnly Property Caption As String = ""
    Public ReadOnly Property EnumValue As [Enum]

    Private _SortOrder As Integer
    Public ReadOnly Property SortOrder As Integer
        Get
            Return _SortOrder
        End Get
    End Property

    ''' <summary>
    ''' Caption comes from the constant's Description attribute, else its name; SortOrder comes from
    ''' its EnumOrder attribute, else its numeric value. A value that matches no declared constant
    ''' gets an empty caption and a SortOrder of -1.
    ''' </summary>
    Public Sub New(newType As [Enum])
        _EnumValue = newType
        _Caption = GetEnumDescription(EnumValue)
        _SortOrder = GetEnumOrder(EnumValue)
    End Sub

    Public Overrides Function ToString() As String
        Return _Caption
    End Function

    ''' <summary>
    ''' Compares by SortOrder alone, so equal orders tie at 0 whatever the captions are; an item
    ''' with order 2 compared against one with order 5 returns -1 and sorts first.
    ''' </summary>
    Public Function CompareTo(other As EnumComboItem) As Integer Implements IComparable(Of EnumComboItem).CompareTo
        If other.SortOrder < _SortOrder Then Return 1
        If other.SortOrder > _SortOrder Then Return -1
        Return 0
    End Function
End Class

Public Enum DateFormatEnum
    dfYYYYMMDD
    dfYYYYMMDDHHMMSS
    dfYYYYMMDDHHMMSSFFF
    dfHHMMSS
    dfYYYYMMDDHHMM
    dfHHMM
    dfDDMMYYYYHHMMSS
End Enum

''' <summary>
''' Part bits are 1, 2, 4, 8 and 16, and LeadingZeroes at 4096 is combined on top of them; for
''' example, LMinsSecs is 4096 Or 4 Or 2 = 4102.
''' </summary>
<Flags()>
Public Enum TrimTimeParts
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8
    MinsSecs = Mins Or Secs
    MinsSecsHundredths = Mins Or Secs Or Hundredths
    HoursMins = Hours Or Mins
    HoursMinsSecs = Hours Or Mins Or Secs
    HoursMinsSecsHundredths = Hours Or Mins Or Secs Or Hundredths
    HoursMinsSecsMilliseconds = Hours Or Mins Or Secs Or Milliseconds
    LeadingZeroes = 4096
    LHundredths = LeadingZeroes Or Hundredths
    LSecs = LeadingZeroes Or Secs
    LMinsSecs = LeadingZeroes Or Mins Or Secs
    LMinsSecsHundredths = LeadingZeroes Or Mins Or Secs Or Hundredths
    LHoursMins = LeadingZeroes Or Hours Or Mins
    LHoursMinsSecs = LeadingZeroes Or Hours Or Mins Or Secs
    LHoursMinsSecsHundredths = LeadingZeroes Or Hours Or Mins Or Secs Or Hundredths
    LHoursMinsSecsMilliseconds = LeadingZeroes Or Hours Or Mins Or Secs Or Milliseconds
End Enum

''' <summary>
''' Numbering starts at 1, so the members run from 1 to 5 and 0 matches none of them.
''' </summary>
Public Enum CheckStringTypeEnum
    Numbers = 1
    AlphaNumeric
    UCaseAlphabet
    AlphabetAndSpace
    NumbersAndSpace
End Enum
