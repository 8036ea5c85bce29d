' Stand-in for the maker's GaldeLio.Publishing6 library, which no registry serves: part 006 passes
' it the debug settings, as it does to every library it uses.
Namespace GaldeLio.Publishing6

    Partial Public Class PublisherCoreShared

        Public Shared Property DebugConfig As GaldeLio.Common6.DebugConfig

        Public Shared Sub SetDebugMode(config As GaldeLio.Common6.DebugConfig)
            DebugConfig = config
        End Sub

    End Class

End Namespace
