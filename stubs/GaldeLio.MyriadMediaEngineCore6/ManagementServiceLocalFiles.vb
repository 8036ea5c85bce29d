' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry): the
' profile folder helper that part 008 (the management service) and part 006 call by its short name.
' It does its plain work for real: the same folder as MediaEngCoreShared.GetMyriadLocalFilesDirectory.
Namespace GaldeLio.MyriadMediaEngineCore6

    Public Module LocalFilesMethods

        ''' <summary>The folder of the profile's local files (settings, logs).</summary>
        Public Function GetLocalFilesDirectory(profileName As String) As String
            Return MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName)
        End Function

    End Module

End Namespace
