' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the split group
' ranges and the login-with-code answer that part 005's hub core carries. Plain data.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadCore6.Splits

    ''' <summary>A range of split group numbers and its name.</summary>
    Public Class SplitGroupRange
        Public Property StartGroup As Integer
        Public Property EndGroup As Integer
        Public Property Name As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.Connections

    Partial Public Interface IConnectionBase

        ''' <summary>A login's answer when a one-time code may be asked for.</summary>
        Class LoginWithOTPCodeResult
            Inherits BooleanResult
        End Class

    End Interface

End Namespace
