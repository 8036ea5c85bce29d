' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry):
' where a profile's local settings files live, and the media engine's player types. The folder
' helper does its plain work for real: <local application data>\GaldeLio\Myriad v<N>\<profile>.
Imports System.IO

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaEngCoreShared

        ''' <summary>The product version whose files are meant; the names the parts use for one version share its number.</summary>
        Public Enum MyriadVersionEnum
            v5 = 5
            Myriad5 = 5
            Version52 = 5
            v6 = 6
            v600 = 6
            Version6 = 6
            Myriad_v6 = 6
            Myriad6 = 6
            MyriadPlayout6 = 6
            VersionCur = 6
        End Enum

        ''' <summary>The folder that holds the profile's local settings files (not created here).</summary>
        Public Shared Function GetMyriadLocalFilesDirectory(profileName As String, Optional version As MyriadVersionEnum = MyriadVersionEnum.VersionCur) As String
            Dim baseFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Return Path.Combine(baseFolder, "GaldeLio", $"Myriad v{CInt(version)}", profileName)
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaEngine

    Public Enum PlayerTypeEnum
        NotSet
        LocalEngine
        RemoteMyriadEngine
        Preview
        AutoPlayer
        Smx
        Remote
        Grpc
        Standard
    End Enum

    End Class

End Namespace
