' Stand-in for the maker's GaldeLio.AudioMonitorCore6 library (not served by any registry): part
' 006 passes it the debug settings, as it does to every library it uses.
Namespace GaldeLio.AudioMonitorCore6

    Partial Public Class AudioMonitorShared

        Public Shared Property DebugConfig As GaldeLio.Common6.DebugConfig

        Public Shared Sub SetDebugMode(config As GaldeLio.Common6.DebugConfig)
            DebugConfig = config
        End Sub

    End Class

End Namespace
