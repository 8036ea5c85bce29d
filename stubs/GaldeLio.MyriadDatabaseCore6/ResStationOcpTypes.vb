' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' OCP output list entry and write options that part 005's OCP hub pieces pass to the OCP store.
Namespace GaldeLio.MyriadDatabaseCore6.OCP

    ''' <summary>One of a station's now-playing outputs, as the output list shows it.</summary>
    Public Class OCPOutputInfo
        Public Property Reference As Integer
        Public Property StationId As Integer
        Public Property OutputType As OutputTypeEnum
        Public Property OutputTypeReference As String = ""
        Public Property Description As String = ""
        Public Property IsEnabled As Boolean
    End Class

    ''' <summary>How an output's settings are written (the settings carry the output they are for).</summary>
    Public Class WriteOcpOutputParams
    End Class

End Namespace
