' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry):
' what part 006's first-run setup asks of it: the Myriad data folder and the media engine settings
' of a profile. No media engine is installed here: no data folder is found, and the settings are
' plain data that load as defaults.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaEngCoreShared

        ''' <summary>The folder holding the Myriad media data; "" when none is found (always, here).</summary>
        Public Shared Function FindDataLocation(silentMode As Boolean) As String
            Return ""
        End Function

    End Class

    Partial Public Class MediaEngineSettings

        Public Enum LoadProfileAppTypeEnum
            Myriad = 0
            MyriadPlayback = 1
            RecorderClient = 2
            Playout
            PlayoutApp
        End Enum

        Public Property ApplicationType As LoadProfileAppTypeEnum
        Public Property ProfileName As String = ""

        ''' <summary>Loads the profile's media engine settings: the defaults here.</summary>
        Public Function LoadProfile(applicationType As LoadProfileAppTypeEnum, profileName As String, owner As Object, silentMode As Boolean) As Boolean
            Me.ApplicationType = applicationType
            Me.ProfileName = If(profileName, "")
            Return True
        End Function

    End Class

End Namespace
