' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): profile
' settings. No multi-profile configuration is kept here, so multi-profiles read as off.
Namespace GaldeLio.Common6

    Partial Public Class Profiles

        Public Shared Function IsMultiProfilesEnabled() As Boolean
            Return False
        End Function

    End Class

    Partial Public Class ProfileDescription

        <Flags>
        Public Enum LocationTypeFlags
            Local = 1
            All = 255
            AllSoftware = 255
        End Enum

    End Class

    ''' <summary>What a profile picker offers and, once closed, what was picked.</summary>
    Partial Public Class SelectProfileParams

        Public Property SelectedProfileName As String = ""

    End Class

End Namespace
