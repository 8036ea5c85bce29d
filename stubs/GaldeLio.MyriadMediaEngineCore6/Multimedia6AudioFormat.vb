' Stand-in for the maker's GaldeLio.Multimedia6 library (not served by any registry): the audio
' format that part 009's send-to locations store as a legacy text form. Placed in the media engine
' stand-in, the lowest library its callers share.
Namespace GaldeLio.Multimedia6

    Partial Public Class AudioFormat

        ''' <summary>The format as one line of text (for example "PCM,44100,16,2").</summary>
        Public Property LegacySerialisation As String = "PCM,44100,16,2"

    End Class

End Namespace
