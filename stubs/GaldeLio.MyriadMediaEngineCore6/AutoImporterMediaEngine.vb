' Stand-in for the maker's GaldeLio.MyriadMediaEngineCore6 library (not served by any registry):
' what part 004 (the auto-importer) uses from it: the library's debug set-up and its shared
' application log.
Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Class MediaEngCoreShared

        Public Shared Property DebugConfig As GaldeLio.Common6.DebugConfig

        ''' <summary>The log that the media library and the program share.</summary>
        Public Shared ReadOnly Property AppLog As New GaldeLio.Common6.AppLog

        Public Shared Sub SetDebugMode(config As GaldeLio.Common6.DebugConfig)
            DebugConfig = config
        End Sub

    End Class

End Namespace
