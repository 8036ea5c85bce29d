' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' remote search limit and a clock's name and reference as the remote edit server (part 005) uses
' them. Plain data.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class DatabaseSettings
        Partial Public Class RemoteSettings
            ''' <summary>The most results a remote search returns (0: no limit set).</summary>
            Public Property LimitSearchResultsCount As Integer
        End Class
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Schedule

    Partial Public Class Clock
        Public Property ClockReference As Integer
        Public Property ClockName As String = ""
    End Class

End Namespace
