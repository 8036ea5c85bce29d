''' <summary>
''' Date and time layouts, numbered in declaration order from zero.
''' </summary>
Public Enum DateFormatEnum
    dfYYYYMMDD = 0
    dfYYYYMMDDHHMMSS
    dfYYYYMMDDHHMMSSFFF

    dfHHMMSS
    dfYYYYMMDDHHMM
    dfHHMM
    dfDDMMYYYYHHMMSS
End Enum
