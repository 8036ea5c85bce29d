' Stand-in for a module of the maker's GaldeLio.Common6 library whose name the code hides; it keeps
' that name. It answers the name of the Windows group that stands for every user, which the
' URL reservations are made for.
Namespace GaldeLio.Common6

    Public Module ___TorvaBex

        Public Function GetEveryoneSecurityGroupName() As String
            Return "Everyone"
        End Function

    End Module

End Namespace
