' Stand-in for the maker's GaldeLio.Multimedia6 library (not served by any registry): the audio
' format kinds the remote edit server (part 005) compares a database's primary format with.
Namespace GaldeLio.Multimedia6

    Partial Public Class AudioFormat
        Public Enum FormatTypeEnum
            Unknown = 0
            Opus
            Aac
            EDL
            OggOpus
        End Enum
    End Class

End Namespace
