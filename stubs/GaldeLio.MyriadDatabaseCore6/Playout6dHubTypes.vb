' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library, which no registry serves: plain data
' part 001's hub PlayoutManager hands its clients: a smart-info custom tab
' report, an advert break of a split player.
Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo.Custom

    Public Class CustomTabReport
        Public Property Title As String
        Public Property Text As String
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.AdvertBreaks

    Public Class AdvertBreak
        Public Property ReferenceDateTimeUtc As Date
        Public Property Reference As Integer
        Public Property Length As TimeSpan
    End Class

End Namespace
